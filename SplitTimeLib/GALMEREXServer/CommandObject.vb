Namespace GALMEREXServer
Public Class CommandObject

    ''' <summary>
    ''' Contestant repeats these markers. Both classes must keep the same values, or its sync
    ''' strings will not parse here.
    ''' </summary>
    Public Const CommandHeader As String = "*#%"
    Public Const CommandFooter As String = "%*#"
    Public Const CommandPayloadSeperator As String = "#"

    Public Property Command As String
    Public Property Payload As String
    Public Property ErrorMsg As String = ""

    Public Sub New()

    End Sub

    Public Sub New(ByVal StringToParse As String)
        ParsePayload(StringToParse)
    End Sub

    ''' <summary>
    ''' Parsing a string recevied from a SplitTimeServer wit a command for example *#%UPDATECONTESTANT#Payload%*#
    ''' </summary>
    Public Sub ParsePayload(ByVal StringPayload As String)
        If Trim(StringPayload) = "" Then Exit Sub
        Try
            Dim Footer As Integer = InStr(StringPayload, CommandFooter, CompareMethod.Text)
            ' A missing header or footer returns without setting ErrorMsg.
            If Footer = 0 Then Exit Sub
            Dim Header As Integer = InStr(StringPayload, CommandHeader, CompareMethod.Text)
            If Header = 0 Then Exit Sub
            Dim Total As String = ""
            Try
                ' This keeps everything from the header up to the footer. For example,
                ' "*#%UPDATECONTESTANT#Payload%*#" has its footer at 28, so 27 characters are kept.
                Total = Mid(StringPayload, Header, Footer - Header)
                Total = Mid(Total, 4) 'Remove header
                ' Command ends at the first "#". Without one the length is -1, Mid throws, and the
                ' catch records the error.
                Command = Mid(Total, 1, InStr(Total, CommandPayloadSeperator, CompareMethod.Text) - 1).ToUpper
                Payload = Mid(Total, InStr(Total, CommandPayloadSeperator, CompareMethod.Text) + 1)
            Catch ex As Exception
                ErrorMsg = ErrorMsg & "Payload or Header corrupt." & vbCrLf & StringPayload
            End Try
        Catch ex As Exception
            ErrorMsg = ErrorMsg & ex.Message
        End Try
    End Sub

End Class
End Namespace
