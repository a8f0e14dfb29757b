Imports ArcMap

' The tests share the plug-in's global state (gElriMex, the settings), so they run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The host stand-in, started once for all tests as the program starts (its window is not shown). It is disposed
''' when the tests' domain unloads: left to the finalizers, Mono's toolbar host disposes the tools combo after its
''' font, and the domain's finalization fails.
''' </summary>
Public NotInheritable Class Host
    Private Shared sApp As MxApplication

    Public Shared ReadOnly Property App As MxApplication
        Get
            If sApp Is Nothing Then
                sApp = New MxApplication
                sApp.Start(Nothing)
                AddHandler AppDomain.CurrentDomain.DomainUnload, Sub() sApp.Dispose()
            End If
            Return sApp
        End Get
    End Property
End Class
