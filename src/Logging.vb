''' <summary>
''' Writes levelled, timestamped log lines, dropping any whose level is below the threshold (default
''' Message, so all pass). Each entry is a header of time, level name padded to 12 characters and
''' message. When extra args are given, they follow, indented to the timestamp width, between a dash
''' rule and an equals rule, each 99 minus the timestamp length wide: a debug time such as
''' "12:34:56.789" has 12 characters, giving 87-character rules. The Debugging handler omits the
''' date and writes each line through Debug.WriteLine. Information, Warning, Exlamation and Critical
''' forward to log with their own level.
''' </summary>
Public Class Logging
    Public Enum EnumHandler
        Debugging = 0
        FileHandler = 1
    End Enum

    Public Enum EnumLevel
        Message = 0
        Information = 10
        Warning = 20
        Exlamation = 30
        Critical = 40
        None = 50
    End Enum

    Private _Handler As EnumHandler = EnumHandler.Debugging
    Private _Level As EnumLevel = EnumLevel.Message
    Private _Format As String
    Friend Message As String

    Sub log(ByVal aLevel As EnumLevel, ByVal aMessage As String, ByVal ParamArray args() As String)
        If aLevel >= _Level Then
            Dim lLst As New List(Of String)
            Dim lMsg As String
            Dim lIndent As String
            Dim lTime As String
            Dim i As Integer

            lTime = DateTime.Now.ToString(IIf(_Handler = EnumHandler.Debugging, "", "yyyy'-'MM'-'dd' '") & "HH':'mm':'ss'.'fff")

            lLst.Add(String.Format("{0} {1,-12} {2}", lTime, aLevel.ToString, aMessage))
            If args.Count > 0 Then
                lIndent = Space(lTime.Length)
                lLst.Add(StrDup(99 - lTime.Length, "-"))
                For i = 0 To args.GetUpperBound(0)
                    lLst.Add(String.Format("{0} {1}", lIndent, args(i)))
                Next
                lLst.Add(StrDup(99 - lTime.Length, "="))
            End If

            Select Case _Handler
                Case EnumHandler.FileHandler

                Case Else
                    For Each lMsg In lLst
                        Debug.WriteLine(lMsg)
                    Next

            End Select
        End If
    End Sub

    Sub Information(ByVal aMessage As String, ByVal ParamArray args() As String)
        log(EnumLevel.Information, aMessage, args)
    End Sub

    Sub Warning(ByVal aMessage As String, ByVal ParamArray args() As String)
        log(EnumLevel.Warning, aMessage, args)
    End Sub

    Sub Exlamation(ByVal aMessage As String, ByVal ParamArray args() As String)
        log(EnumLevel.Exlamation, aMessage, args)
    End Sub

    Sub Critical(ByVal aMessage As String, ByVal ParamArray args() As String)
        log(EnumLevel.Critical, aMessage, args)
    End Sub
End Class
