' Supplies a property-grid editor that opens an ArcGIS catalog dialog for ElriMex .ini files. It
' replaces the edited value with the folder that holds the chosen file. EditValue gets the forms
' editor service and calls Execute only when the context, its instance and the service all exist.
' Execute receives the value by reference, and EditValue returns whatever is left in it, so a
' cancelled dialog returns the value unchanged.
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms.Design

Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI

''' <summary>
''' Property editor that lets the user pick a ElriMex configuration .ini file and stores the
''' folder that contains it.
''' </summary>
Public Class OcElriMexRootEditor
    Inherits UITypeEditor
    Private service As IWindowsFormsEditorService

    Public Overrides Function EditValue(context As ITypeDescriptorContext, provider As IServiceProvider, value As Object) As Object
        If context Is Nothing = False AndAlso context.Instance Is Nothing = False AndAlso provider Is Nothing = False Then
            Me.service = CType(provider.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)

            If Me.service Is Nothing = False Then
                Execute(value)
            End If
        End If
        Return value
    End Function

    Public Overrides Function GetEditStyle(context As ITypeDescriptorContext) As UITypeEditorEditStyle
        If context Is Nothing = False AndAlso context.Instance Is Nothing = False Then
            Return UITypeEditorEditStyle.Modal
        End If
        Return UITypeEditorEditStyle.Modal
    End Function

    Public Sub Execute(ByRef value As Object)
        Dim pGxDialog As IGxDialog = New GxDialogClass()
        Dim pOutfilter As IGxObjectFilter = New GxFilterFileElriMexINI
        Dim pEnumGxObject As IEnumGxObject = Nothing
        Dim pGxCatalog As IGxCatalog = pGxDialog.InternalCatalog
        Dim pGxFileFilter As IGxFileFilter = pGxCatalog.FileFilter

        Dim pGxObject As IGxObject
        ' Any existing INI file type is removed and Ix is reset to -1, so the type is always added
        ' again below with this filter's name and icon.
        Dim Ix As Integer = pGxFileFilter.FindFileType("INI")
        Dim pFileInfo As IO.FileInfo
        If Ix <> -1 Then
            pGxFileFilter.DeleteFileType(Ix)
            Ix = -1
        End If
        If Ix < 0 Then
            ' AddFileType takes the icon as a file path, so the embedded resource is saved as a
            ' bitmap in the temp folder first.
            Dim Bild As String = IO.Path.Combine(IO.Path.GetTempPath, "GxFilterFileElriMexINI.bmp")
            My.Resources.cmdComToolLayout_16.Save(Bild)
            pGxFileFilter.AddFileType("ini", pOutfilter.Name, Bild)
        End If

        pGxDialog.ObjectFilter = pOutfilter
        pGxDialog.RememberLocation = True
        pGxDialog.AllowMultiSelect = False
        pGxDialog.Title = "ElriMex-Konfigurationsdatei"

        ' Multi-select is off, so only the first enumerated object is read. For example, picking
        ' C:\Cfg\elrimex.ini gives the folder C:\Cfg.
        If pGxDialog.DoModalOpen(0, pEnumGxObject) = True Then
            pGxObject = pEnumGxObject.Next
            pFileInfo = New IO.FileInfo(pGxObject.FullName)
            Dim aFolder As String = My.Computer.FileSystem.GetParentPath(pFileInfo.FullName)
            ' In the form the setting keeps (trailing separator): Mono's grid reports a change only when
            ' the property then holds the very value the editor returned.
            ElriMexConfiguration.IsElriMexRoot(aFolder)

            value = aFolder

        End If

    End Sub
End Class
