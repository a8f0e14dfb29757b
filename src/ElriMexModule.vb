Imports ESRI.ArcGIS.esriSystem

''' <summary>
''' Globals of the extension.
''' </summary>
Public Module ElriMexModule

    ''' <summary>
    ''' The running extension, set by ElriMexExtension.Startup and cleared by Shutdown.
    ''' </summary>
    Public gElriMex As ElriMexExtension

End Module

''' <summary>
''' Identity of the extension. ExtensionUID is written as "XtnID" into the layer extensions of the
''' query layers and as "savGUID" into the settings files.
''' </summary>
Public Class ElriMexBase

    Public Shared ReadOnly Item As New ElriMexBase

    ''' <summary>
    ''' A new UID holding the extension's class ID in braces on every read.
    ''' </summary>
    Public ReadOnly Property ExtensionUID() As UID
        Get
            Dim pUID As UID = New UIDClass
            pUID.Value = "{" & ElriMexExtension.ClassId & "}"
            Return pUID
        End Get
    End Property

End Class
