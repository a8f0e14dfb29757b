Option Explicit On

Namespace ElriMex

    ''' <summary>
    ''' Registry entries of the ElriMex program under HKEY_CURRENT_USER\Software\ElriMex-System. The
    ''' ComServer key holds the program's root folder (ApplicationFolder), its build (Build) and the
    ''' window handle of a running program (Handle).
    ''' </summary>
    Friend NotInheritable Class Registry

        Private Const mcComServer As String = "ComServer"

        ''' <summary>Full key paths as Microsoft.Win32.Registry.GetValue expects them.</summary>
        Friend NotInheritable Class Key
            Friend Const Root As String = "HKEY_CURRENT_USER\Software\ElriMex-System"

            ''' <summary>
            ''' Without a name the key of all registered databases, with a name the key of that
            ''' database, e.g. "...\Database\Demo".
            ''' </summary>
            Friend Shared Function Database(Optional ByVal aName As String = Nothing) As String
                If String.IsNullOrEmpty(aName) Then Return Root & "\Database"
                Return Root & "\Database\" & aName
            End Function

            Friend Shared ReadOnly Property ComServer() As String
                Get
                    Return Root & "\" & mcComServer
                End Get
            End Property
        End Class

        ''' <summary>Root folder of the program; Nothing when the key or value is missing.</summary>
        Friend Shared Function getRootDir() As String
            Return CType(Microsoft.Win32.Registry.GetValue(Key.ComServer, "ApplicationFolder", Nothing), String)
        End Function

        ''' <summary>Build of the installed program; "" when not registered.</summary>
        Friend Shared Function getBuild() As String
            Return CStr(Microsoft.Win32.Registry.GetValue(Key.ComServer, "Build", ""))
        End Function

        ''' <summary>Window handle of the running program; 0 when none is registered.</summary>
        Friend Shared Function getHandle() As Int64
            Dim objRes As Object = Microsoft.Win32.Registry.GetValue(Key.ComServer, "Handle", 0)
            If objRes Is Nothing Then Return 0
            Return CLng(objRes)
        End Function

    End Class

End Namespace
