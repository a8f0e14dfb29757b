' Stand-in for the host's ArcObjects library (ESRI.ArcGIS.CatalogUI): the catalog's open/save dialog, here a
' plain WinForms file dialog whose chosen files and save location the object filter accepts or refuses.
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Catalog

Namespace ESRI.ArcGIS.CatalogUI

    Public Interface IGxDialog
        Property Title As String
        Property ObjectFilter As IGxObjectFilter
        ''' <summary>A folder or file path to start in.</summary>
        Property StartingLocation As Object
        Property AllowMultiSelect As Boolean
        Property RememberLocation As Boolean
        Property ButtonCaption As String
        ''' <summary>The file name to save (set before DoModalSave, the chosen one after it).</summary>
        Property Name As String
        ''' <summary>The folder of the last chosen or saved object.</summary>
        ReadOnly Property FinalLocation As IGxObject
        ReadOnly Property InternalCatalog As IGxCatalog
        Function DoModalOpen(ByVal parentWindow As Integer, ByRef Selection As IEnumGxObject) As Boolean
        Function DoModalSave(ByVal parentWindow As Integer) As Boolean
    End Interface

    Public Class GxDialogClass
        Implements IGxDialog

        Private Shared ReadOnly sCatalog As New GxCatalogClass
        Private Shared sLastLocation As String = ""

        Private mFilter As IGxObjectFilter
        Private mStart As Object
        Private mFinal As IGxObject
        Private mTitle, mButton As String
        Private mName As String = ""
        Private mMulti, mRemember As Boolean

        Public Property Title As String Implements IGxDialog.Title
            Get
                Return mTitle
            End Get
            Set(value As String)
                mTitle = value
            End Set
        End Property
        Public Property ObjectFilter As IGxObjectFilter Implements IGxDialog.ObjectFilter
            Get
                Return mFilter
            End Get
            Set(value As IGxObjectFilter)
                mFilter = value
            End Set
        End Property
        Public Property StartingLocation As Object Implements IGxDialog.StartingLocation
            Get
                Return mStart
            End Get
            Set(value As Object)
                mStart = value
            End Set
        End Property
        Public Property AllowMultiSelect As Boolean Implements IGxDialog.AllowMultiSelect
            Get
                Return mMulti
            End Get
            Set(value As Boolean)
                mMulti = value
            End Set
        End Property
        Public Property RememberLocation As Boolean Implements IGxDialog.RememberLocation
            Get
                Return mRemember
            End Get
            Set(value As Boolean)
                mRemember = value
            End Set
        End Property
        ''' <summary>Kept only: a WinForms file dialog has no settable button caption.</summary>
        Public Property ButtonCaption As String Implements IGxDialog.ButtonCaption
            Get
                Return mButton
            End Get
            Set(value As String)
                mButton = value
            End Set
        End Property
        Public Property Name As String Implements IGxDialog.Name
            Get
                Return mName
            End Get
            Set(value As String)
                mName = value
            End Set
        End Property
        Public ReadOnly Property FinalLocation As IGxObject Implements IGxDialog.FinalLocation
            Get
                Return mFinal
            End Get
        End Property
        Public ReadOnly Property InternalCatalog As IGxCatalog Implements IGxDialog.InternalCatalog
            Get
                Return sCatalog
            End Get
        End Property

        ''' <summary>Shows an open dialog until the user cancels or every chosen file is one the filter displays and lets choose.</summary>
        Public Function DoModalOpen(ByVal parentWindow As Integer, ByRef Selection As IEnumGxObject) As Boolean Implements IGxDialog.DoModalOpen
            ' In ArcObjects the GxDialog lists only the objects its ObjectFilter can display. This
            ' stub lists every file that matches the dialog patterns. It checks CanDisplayObject
            ' and CanChooseObject only after the user confirms, and on a refusal it shows a
            ' message and reopens the dialog.
            Using aDlg As New OpenFileDialog
                aDlg.Multiselect = mMulti
                Prepare(aDlg)
                Do
                    If aDlg.ShowDialog(Owner(parentWindow)) <> DialogResult.OK Then Return False
                    Dim aChosen As New List(Of IGxObject)
                    For Each aFile As String In aDlg.FileNames
                        Dim aObj As New GxFileClass(aFile)
                        Dim aResult As esriDoubleClickResult = esriDoubleClickResult.esriDCRDefault
                        If mFilter Is Nothing OrElse (mFilter.CanDisplayObject(aObj) AndAlso mFilter.CanChooseObject(aObj, aResult)) Then aChosen.Add(aObj)
                    Next
                    If aChosen.Count = aDlg.FileNames.Length Then
                        Finish(System.IO.Path.GetDirectoryName(aDlg.FileName))
                        Selection = New EnumGxObjectClass(aChosen)
                        Return True
                    End If
                    Refuse(aDlg.FileName)
                Loop
            End Using
        End Function

        ''' <summary>Shows a save dialog until the user cancels or the filter lets save the name in the folder.</summary>
        Public Function DoModalSave(ByVal parentWindow As Integer) As Boolean Implements IGxDialog.DoModalSave
            ' Like DoModalOpen, this stub runs the ObjectFilter only after the user confirms a
            ' name in a plain WinForms save dialog. On refusal it shows a message box and opens
            ' the dialog again instead of keeping the browser open.
            Using aDlg As New SaveFileDialog
                Prepare(aDlg)
                aDlg.FileName = mName
                Do
                    If aDlg.ShowDialog(Owner(parentWindow)) <> DialogResult.OK Then Return False
                    Dim aLocation As New GxFileClass(System.IO.Path.GetDirectoryName(aDlg.FileName))
                    Dim aName As String = System.IO.Path.GetFileName(aDlg.FileName)
                    Dim aExists As Boolean = System.IO.File.Exists(aDlg.FileName)
                    If mFilter Is Nothing OrElse mFilter.CanSaveObject(aLocation, aName, aExists) Then
                        mName = aName
                        Finish(aLocation.FullName)
                        Return True
                    End If
                    Refuse(aDlg.FileName)
                Loop
            End Using
        End Function

        ''' <summary>Title, start folder and the file patterns: the filter's (from "(pattern)" at the end of its
        ''' description), the catalog's file types, all files.</summary>
        Private Sub Prepare(ByVal aDlg As FileDialog)
            aDlg.Title = mTitle
            Dim aFilters As New List(Of String)
            If mFilter IsNot Nothing Then
                Dim aMatch As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(mFilter.Description, "\(([^()\s]+)\)\s*$")
                aFilters.Add(mFilter.Description & "|" & If(aMatch.Success, aMatch.Groups(1).Value, "*.*"))
            End If
            For Each aType As String() In sCatalog.Filter.Types
                aFilters.Add(String.Format("{1} (*.{0})|*.{0}", aType(0), aType(1)))
            Next
            aFilters.Add("*.*|*.*")
            aDlg.Filter = String.Join("|", aFilters)
            Dim aStart As String = If(mStart Is Nothing, "", CStr(mStart))
            If System.IO.File.Exists(aStart) Then aStart = System.IO.Path.GetDirectoryName(aStart)
            If aStart = "" AndAlso mRemember Then aStart = sLastLocation
            If aStart <> "" AndAlso System.IO.Directory.Exists(aStart) Then aDlg.InitialDirectory = aStart
        End Sub

        Private Sub Finish(ByVal aFolder As String)
            mFinal = New GxFileClass(aFolder)
            sLastLocation = aFolder
        End Sub

        Private Sub Refuse(ByVal aFile As String)
            MsgBox(String.Format("{0}{1}{1}{2}", aFile, vbNewLine, If(mFilter Is Nothing, "", mFilter.Description)), MsgBoxStyle.Exclamation, mTitle)
        End Sub

        Private Shared Function Owner(ByVal parentWindow As Integer) As IWin32Window
            If parentWindow = 0 Then Return Nothing
            Return Control.FromHandle(New IntPtr(parentWindow))
        End Function
    End Class

End Namespace
