Option Explicit On

Namespace ElriMex

    Public Enum enumProgState
        ''' <summary>
        ''' UShort.MinValue is 0, and the other members are single bit flags.
        ''' </summary>
        NotAvailable = UShort.MinValue
        Available = 1
        Running = 2
        Connected = 4
        Undefined = 8
    End Enum

End Namespace
