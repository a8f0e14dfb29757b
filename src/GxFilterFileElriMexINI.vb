Imports ESRI.ArcGIS.Catalog

''' <summary>
''' Catalog dialog filter that shows the basic types plus only files named elrimex.ini, and lets
''' only that file be chosen.
''' </summary>
Public Class GxFilterFileElriMexINI
    Implements IGxObjectFilter

    Private mBasicFilter As IGxObjectFilter

    Sub New()
        ' Create the basic filter that is used to decide whether to display 
        ' an object in the GxDialog
        mBasicFilter = New GxFilterBasicTypesClass()
    End Sub

    Public Function CanChooseObject(ByVal [object] As IGxObject, ByRef result As ESRI.ArcGIS.Catalog.esriDoubleClickResult) As Boolean Implements IGxObjectFilter.CanChooseObject
        Dim lCanChooseObject As Boolean = False
        If TypeOf [object] Is IGxFile Then
            ' If a single file is selected then check if it is the elrimex.ini file
            Dim lInfo As New System.IO.FileInfo([object].Name)
            ' The whole file name is compared, not the extension, so "ElriMex.INI" is accepted
            ' but "other.ini" is not.
            lCanChooseObject = (lInfo.Name.ToLower = "elrimex.ini")
        Else
            lCanChooseObject = False
        End If
        Return lCanChooseObject
    End Function

    Public Function CanDisplayObject(ByVal [object] As IGxObject) As Boolean Implements IGxObjectFilter.CanDisplayObject
        CanDisplayObject = False

        Try
            ' Display all objects that are shown by the basic types filter
            If mBasicFilter.CanDisplayObject([object]) = True Then
                CanDisplayObject = True
                Exit Try
            End If


            If TypeOf [object] Is IGxFile Then
                ' If a single file is selectable then check if it is the elrimex.ini file
                Dim pInfo As New System.IO.FileInfo([object].Name)
                ' The name is lower-cased first, so the match ignores case.
                CanDisplayObject = (pInfo.Name.ToLower = "elrimex.ini")
            End If

        Catch ex As Exception
            ' After the message box the function returns False, so an object that raised an
            ' error is hidden.
            MsgBox("IGxObjectFilter_CanDisplayObject - " & Err.Description)
        End Try
    End Function

    Public Function CanSaveObject(ByVal Location As IGxObject, ByVal newObjectName As String, ByRef objectAlreadyExists As Boolean) As Boolean Implements IGxObjectFilter.CanSaveObject

    End Function

    Public ReadOnly Property Description() As String Implements IGxObjectFilter.Description
        Get
            Return "ElriMex Initialisation File (elrimex.ini)"
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements IGxObjectFilter.Name
        Get
            Return "ElriMex Initialisation File"
        End Get
    End Property
End Class

''' <summary>
''' Catalog dialog filter that shows the basic types plus layout files with the .glo extension,
''' and lets only .glo files be chosen.
''' </summary>
Public Class GxFilterFileElriMexLayouts
    Implements IGxObjectFilter

    Private mBasicFilter As IGxObjectFilter

    Sub New()
        ' Create the basic filter that is used to decide whether to display 
        ' an object in the GxDialog
        mBasicFilter = New GxFilterBasicTypesClass()
    End Sub

    Public Function CanChooseObject(ByVal [object] As IGxObject, ByRef result As ESRI.ArcGIS.Catalog.esriDoubleClickResult) As Boolean Implements IGxObjectFilter.CanChooseObject
        Dim lCanChooseObject As Boolean = False
        If TypeOf [object] Is IGxFile Then
            ' If a single file is selected then check if it is a layout file
            Dim lInfo As New System.IO.FileInfo([object].Name)
            ' The extension is lower-cased, so "plan.GLO" matches; a name without a dot has an
            ' empty extension and is rejected.
            lCanChooseObject = (lInfo.Extension.ToLower = ".glo")
        End If
        Return lCanChooseObject
    End Function

    Public Function CanDisplayObject(ByVal [object] As IGxObject) As Boolean Implements IGxObjectFilter.CanDisplayObject
        CanDisplayObject = False

        Try
            ' Display all objects that are shown by the basic types filter
            If mBasicFilter.CanDisplayObject([object]) = True Then
                CanDisplayObject = True
                Exit Try
            End If


            If TypeOf [object] Is IGxFile Then
                ' If a single file is selectable then check if it is a layout file
                Dim pInfo As New System.IO.FileInfo([object].Name)
                Select Case pInfo.Extension.ToLower
                    Case ".glo"
                        CanDisplayObject = True
                    Case Else
                        CanDisplayObject = False
                End Select
            End If

        Catch ex As Exception
            ' After the message box the function returns False, so an object that raised an
            ' error is hidden.
            MsgBox("IGxObjectFilter_CanDisplayObject - " & Err.Description)
        End Try
    End Function

    Public Function CanSaveObject(ByVal Location As IGxObject, ByVal newObjectName As String, ByRef objectAlreadyExists As Boolean) As Boolean Implements IGxObjectFilter.CanSaveObject

    End Function

    Public ReadOnly Property Description() As String Implements IGxObjectFilter.Description
        Get
            Return "ElriMex Layouts (*.glo)"
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements IGxObjectFilter.Name
        Get
            Return "ElriMex Layout"
        End Get
    End Property
End Class
