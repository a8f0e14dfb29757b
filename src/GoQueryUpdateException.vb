''' <summary>
''' Warning from updating a query's feature class (geometry errors, failed reloads). The message
''' is meant for the user; collections join the messages of several queries into one.
''' </summary>
Public Class GoQueryUpdateException
    Inherits ApplicationException

    Public Sub New(ByVal aMessage As String)
        MyBase.New(aMessage)
    End Sub

    Public Sub New(ByVal aMessage As String, ByVal aInner As Exception)
        MyBase.New(aMessage, aInner)
    End Sub
End Class
