' Stand-in for the host's ArcObjects library (ESRI.ArcGIS.DataSourcesGDB): the scratch workspace factory,
' handing out in-memory workspaces (ESRI.ArcGIS.Geodatabase.MemoryWorkspace).
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.DataSourcesGDB
    Public Interface IScratchWorkspaceFactory
        ReadOnly Property DefaultScratchWorkspace As IWorkspace
        Function CreateNewScratchWorkspace() As IWorkspace
    End Interface

    ''' <summary>One default scratch workspace per process; each new one gets its own PathName.</summary>
    Public Class ScratchWorkspaceFactoryClass
        Implements IScratchWorkspaceFactory
        Private Shared ReadOnly mLock As New Object
        Private Shared mDefault As IWorkspace
        Private Shared mCount As Integer

        Public ReadOnly Property DefaultScratchWorkspace As IWorkspace Implements IScratchWorkspaceFactory.DefaultScratchWorkspace
            Get
                SyncLock mLock
                    If mDefault Is Nothing Then mDefault = New MemoryWorkspace("in_memory\scratch")
                    Return mDefault
                End SyncLock
            End Get
        End Property
        Public Function CreateNewScratchWorkspace() As IWorkspace Implements IScratchWorkspaceFactory.CreateNewScratchWorkspace
            SyncLock mLock
                mCount += 1
                Return New MemoryWorkspace("in_memory\scratch" & mCount)
            End SyncLock
        End Function
    End Class
End Namespace
