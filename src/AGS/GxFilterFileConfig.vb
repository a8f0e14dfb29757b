Imports ESRI.ArcGIS.Catalog

Namespace AGS
    ''' <summary>
    ''' Catalog dialog filter that shows everything the basic types filter shows plus files with the
    ''' .config extension, and lets only .config files be chosen.
    ''' </summary>
    Public Class GxFilterFileConfig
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
                ' If a single file is selected then check if it is a config file
                Dim lInfo As New System.IO.FileInfo([object].Name)
                ' The extension is lower-cased before comparing, so "App.CONFIG" is accepted too.
                lCanChooseObject = (lInfo.Extension.ToLower = ".config")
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
                    ' If a single file is selectable then check if it is a config file
                    Dim pInfo As New System.IO.FileInfo([object].Name)
                    Select Case pInfo.Extension.ToLower
                        Case ".config"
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
            ' Saving is allowed at any location and under any name.
            Return True
        End Function

        Public ReadOnly Property Description() As String Implements IGxObjectFilter.Description
            Get
                Return "Configuration File (*.config)"
            End Get
        End Property

        Public ReadOnly Property Name() As String Implements IGxObjectFilter.Name
            Get
                Return "Configuration File"
            End Get
        End Property
    End Class
End Namespace
