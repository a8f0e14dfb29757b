Option Explicit On

Namespace ElriMex

    Public Enum enumProgState
        ''' <summary>
        ''' The other members are single bit flags.
        ''' </summary>
        NotAvailable = 0
        Available = 1
        Running = 2
        Connected = 4
        Undefined = 8
    End Enum

End Namespace
