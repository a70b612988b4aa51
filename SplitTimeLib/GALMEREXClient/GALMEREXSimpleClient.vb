' Keeps a TCP connection to a server on port 21000 and turns the text it sends into events.
' Connect opens the socket and arms an asynchronous read. doRead decodes each chunk as UTF-8,
' FixBuffers cuts the joined text into messages framed by CommandHeader and CommandFooter and
' carries any unfinished tail in RestBuffer, and ParseMessage raises one event per known command.
' The Request methods and SendMessage write ASCII text and do nothing unless ServerState is
' Connected, so Connect must succeed first. A TIMESYNC reply sets TimeDiff, which later
' SETRUNNINGTIME messages subtract from their start ticks.
Imports System.Text

Namespace GALMEREXClient

    Public Class GALMEREXSimpleClient
        Implements System.ComponentModel.INotifyPropertyChanged


        ''' <summary>
        ''' A framed message reads header, command, separator, payload, footer; for example
        ''' "*#%FULLSYNC#NoData%*#".
        ''' </summary>
        Public Const CommandHeader As String = "*#%"
        Public Const CommandFooter As String = "%*#"
        Public Const CommandPayloadSeperator As String = "#"
        Private client As System.Net.Sockets.TcpClient
        Private Const BYTES_TO_READ As Integer = 1024

        ''' <summary>
        ''' Shared by Connect and doRead; only one read is pending at a time because doRead starts
        ''' the next read after the current chunk has been handled.
        ''' </summary>
        Private myreadBuffer(BYTES_TO_READ) As Byte
        Private mywriteBuffer(BYTES_TO_READ) As Byte
        ''' <summary>
        ''' Text after the last complete footer, prepended to the next chunk in FixBuffers so that a
        ''' message split across reads is parsed once its footer arrives.
        ''' </summary>
        Private RestBuffer As String = ""
        ''' <summary>
        ''' Keeps the bytes of a multi-byte character split across two reads for the next read.
        ''' </summary>
        Private myDecoder As Decoder = Encoding.UTF8.GetDecoder()


        ''' <summary>
        ''' Server ticks minus local ticks, set by a TIMESYNC reply and taken off every running-time
        ''' start sent in server ticks.
        ''' </summary>
        Private _TimeDiff As Int64 = 0


#Region "EventHandlers"

        Public Event ConnectionStateChanged(ByVal NewState As ConnectionState)
        Public Event COMMUpdateContestant(ByVal csCont As Contestant)
        Public Event COMMDeleteContestant(ByVal csCont As Contestant)
        Public Event COMMClearContestants()
        Public Event DebugInfo(ByVal DebugMessage As String)
        Public Event COMMSyncStart()
        Public Event COMMSyncEnd()
        Public Event COMMSetSort(ByVal SortOption As SortObject)
        Public Event COMMSetMode(ByVal NewMode As ScoreboardState)
        Public Event RunningTimeOn(ByVal DistanceName As String, ByVal Starttime As Int64)
        Public Event RunningTimeOff(ByVal DistanceName As String)
        Public Event TimeSyncReceive()
#End Region


#Region "Properties"

        Private _ErrorMessage As String = ""
        Private _ServerIP As String = "127.0.0.1"
        Private ServerPort As Integer = 21000
        Private _IsConnected As Boolean = False
        Private _ServerState As ConnectionState = ConnectionState.Disconnected

        Property ServerIP As String
            Set(ByVal value As String)
                _ServerIP = value
                OnPropertyChanged("ServerIP")
            End Set

            Get
                Return _ServerIP
            End Get
        End Property

        Property IsConnected As Boolean
            Set(ByVal value As Boolean)

                ' ServerState changes only on a real transition, so setting True twice raises
                ' ConnectionStateChanged once.
                If value And Not _IsConnected Then
                    ServerState = ConnectionState.Connected
                ElseIf Not value And _IsConnected Then
                    ServerState = ConnectionState.Disconnected
                End If

                _IsConnected = value
                OnPropertyChanged("IsConnected")
            End Set

            Get
                Return _IsConnected
            End Get
        End Property

        Property ServerState As ConnectionState
            Set(ByVal value As ConnectionState)
                ' Every set raises ConnectionStateChanged, even when the value is unchanged.
                _ServerState = value

                RaiseEvent ConnectionStateChanged(value)
                OnPropertyChanged("ServerState")
            End Set

            Get
                Return _ServerState
            End Get
        End Property

        Property ErrorMessage As String
            Set(ByVal value As String)

                ' Once the message holds text, each set is appended on a new line, so the text
                ' only grows through this setter.
                If _ErrorMessage = "" Then
                    _ErrorMessage = value
                Else
                    _ErrorMessage &= vbNewLine & value
                End If
                OnPropertyChanged("ErrorMessage")

            End Set

            Get
                Return _ErrorMessage
            End Get
        End Property

        Property TimeDiff As Int64
            Set(ByVal value As Int64)
                _TimeDiff = value
            End Set

            Get
                Return _TimeDiff
            End Get
        End Property

#End Region


#Region "Methods"

        Public Sub Connect(ByVal ConnectToIP As String)
            ServerIP = ConnectToIP
            Connect()
        End Sub

        Public Sub Connect()

            ' From Connecting or Connected a call does nothing, which keeps a second socket from
            ' being opened over the first.
            If ServerState = ConnectionState.Disconnected Or ServerState = ConnectionState.HasError Then

                ServerState = ConnectionState.Connecting

                Try
                    ' The constructor resolves the host and connects before returning, blocking
                    ' the caller; a failure throws and ends in HasError.
                    client = New System.Net.Sockets.TcpClient(ServerIP, ServerPort)

                    ' The read is armed before IsConnected is set, so a reply can already be
                    ' handled by doRead while this method is still running.
                    client.GetStream().BeginRead(myreadBuffer, 0, BYTES_TO_READ, AddressOf doRead, Nothing)

                    ' Moves ServerState to Connected, which is the state every send method checks.
                    IsConnected = True
                    ErrorMessage = ""

                Catch ex As Exception
                    If ErrorMessage = "" Then
                        ErrorMessage = ex.Message
                    Else
                        ErrorMessage &= vbNewLine & ex.Message
                    End If
                    ServerState = ConnectionState.HasError
                End Try
            End If
        End Sub

        Public Sub Disconnect()
            Try
                ' If Connect never created a client, Close throws NullReferenceException, which is
                ' swallowed and leaves the state as it was.
                client.Close()
                ' Turning IsConnected off sets ServerState to Disconnected, so Connect may be
                ' called again.
                IsConnected = False
            Catch ex As Exception

            End Try
        End Sub

        Public Sub RequestFullSync()
            Try
                If ServerState = ConnectionState.Connected Then

                    Dim MSG As String
                    Dim sendBuffer(BYTES_TO_READ) As Byte

                    MSG = CommandHeader & "FULLSYNC" & CommandPayloadSeperator & "NoData" & CommandFooter


                    ' ASCII encoding turns any non-ASCII character into "?"; the array allocated
                    ' above is replaced by the one GetBytes returns.
                    sendBuffer = System.Text.Encoding.ASCII.GetBytes(MSG)
                    ' The write is started without a callback, so a failure that occurs after
                    ' BeginWrite returns does not reach ErrorMessage.
                    client.GetStream().BeginWrite(sendBuffer, 0, sendBuffer.Length, Nothing, client.GetStream)
                End If
            Catch ex As Exception
                ErrorMessage = ex.Message
            End Try
        End Sub

        Public Sub RequestContInfo(ByVal StartnumberOrTag As String)
            Try

                If ServerState = ConnectionState.Connected Then

                    Dim MSG As String
                    Dim sendBuffer(BYTES_TO_READ) As Byte

                    ' The start number or tag is put in as the payload unchanged; for example "12"
                    ' gives "*#%QUERYCONTESTANT#12%*#".
                    MSG = CommandHeader & "QUERYCONTESTANT" & CommandPayloadSeperator & StartnumberOrTag & CommandFooter


                    sendBuffer = System.Text.Encoding.ASCII.GetBytes(MSG)
                    client.GetStream().BeginWrite(sendBuffer, 0, sendBuffer.Length, Nothing, client.GetStream)
                End If

            Catch ex As Exception
                ErrorMessage = ex.Message
            End Try
        End Sub

        Public Sub RequestTimeSync()
            Try

                If ServerState = ConnectionState.Connected Then

                    Dim MSG As String
                    Dim sendBuffer(BYTES_TO_READ) As Byte

                    MSG = CommandHeader & "TIMESYNC" & CommandPayloadSeperator & "NoData" & CommandFooter


                    sendBuffer = System.Text.Encoding.ASCII.GetBytes(MSG)
                    client.GetStream().BeginWrite(sendBuffer, 0, sendBuffer.Length, Nothing, client.GetStream)
                End If

            Catch ex As Exception
                ErrorMessage = ex.Message
            End Try
        End Sub

        Public Sub SendMessage(ByVal strMessage As String)
            Try

                If ServerState = ConnectionState.Connected Then

                    Dim sendBuffer(BYTES_TO_READ) As Byte

                    ' The text goes out as it is; no header or footer is added, so the caller must
                    ' frame it.
                    sendBuffer = System.Text.Encoding.ASCII.GetBytes(strMessage)
                    client.GetStream().BeginWrite(sendBuffer, 0, sendBuffer.Length, Nothing, client.GetStream)
                End If

            Catch ex As Exception
                ErrorMessage = ex.Message
            End Try
        End Sub

#End Region


        Private Sub ParseMessage(ByVal theMessage As String)
            ' Messages that are empty once CR and LF are removed and the rest is trimmed are
            ' skipped.
            If Trim(Replace(Replace(theMessage, vbCr, ""), vbLf, "")) <> "" Then

                Dim TheCmd As GALMEREXServer.CommandObject = New GALMEREXServer.CommandObject(theMessage)

                If TheCmd.ErrorMsg = "" Then

                    ' Commands not listed here are ignored without any error.
                    Select Case TheCmd.Command

                        Case "UPDATECONTESTANT"
                            Dim c As New Contestant(TheCmd.Payload)

                            RaiseEvent COMMUpdateContestant(c)

                        Case "CLEARCONTESTANTS"

                            RaiseEvent COMMClearContestants()

                        Case "DELETECONTESTANT"
                            Dim d As New Contestant(TheCmd.Payload)

                            RaiseEvent COMMDeleteContestant(d)

                        Case "SYNCSTART"

                            RaiseEvent COMMSyncStart()

                        Case "SYNCEND"

                            RaiseEvent COMMSyncEnd()

                        Case "SETSORT"

                            RaiseEvent COMMSetSort(New SortObject(TheCmd.Payload))

                        Case "SETRUNNINGTIME"
                            ' The payload is "distance;ticks". Without a ";" b(1) is out of range,
                            ' the exception is caught, and no event is raised.
                            Dim b() As String = TheCmd.Payload.Split(";")
                            Dim DistName As String
                            Dim Startt As Int64
                            Try
                                DistName = b(0)

                                ' The start is raised in local ticks: server ticks less TimeDiff.
                                ' For example, a start of 1000 with TimeDiff 200 gives 800. Without
                                ' ticks the start is the local now.
                                If IsNumeric(b(1)) Then
                                    Startt = CLng(b(1)) - TimeDiff
                                Else
                                    Startt = Now().Ticks
                                End If

                                RaiseEvent RunningTimeOn(DistName, Startt)
                            Catch ex As Exception

                            End Try


                        Case "REMOVERUNNINGTIME"

                            RaiseEvent RunningTimeOff(TheCmd.Payload)

                        Case "TIMESYNC"

                            Try
                                ' TimeDiff is server ticks minus local ticks: a payload of 5000
                                ' against a local 4800 gives 200. A payload that is not numeric
                                ' leaves TimeDiff as it was, but the event is still raised.
                                If IsNumeric(TheCmd.Payload) Then
                                    TimeDiff = CDbl(TheCmd.Payload) - Now().Ticks
                                End If
                                RaiseEvent TimeSyncReceive()
                            Catch ex As Exception

                            End Try

                        Case "SETMODE"
                            Dim mode As ScoreboardState

                            ' The match ignores case; any other payload selects StateDefault.
                            Select Case TheCmd.Payload.ToUpper
                                Case "STATELIVE"
                                    mode = ScoreboardState.StateLive
                                Case "STATERESULT"
                                    mode = ScoreboardState.StateResult
                                Case Else
                                    mode = ScoreboardState.StateDefault
                            End Select

                            RaiseEvent COMMSetMode(mode)
                    End Select

                Else

                    ErrorMessage = TheCmd.ErrorMsg
                End If
            End If
        End Sub

        ''' <summary>
        ''' Joins RestBuffer with the new text, drops anything before the first header, and parses
        ''' each header-to-footer span. For example, "*#%A#x%*#*#%B#y" parses "*#%A#x%*#" and keeps
        ''' "*#%B#y" in RestBuffer; when a later "%*#" arrives, the joined text completes the second
        ''' message.
        ''' </summary>
        Private Sub FixBuffers(ByVal strData As String)
            Dim tmpBuffer As String

            tmpBuffer = RestBuffer & strData

            Dim strSingleMsg As String = ""

            ' Cleared before the marker check; the check looks at the joined text, so carried-over
            ' text is discarded only when neither it nor the new chunk holds a marker.
            RestBuffer = ""

            If InStr(tmpBuffer, CommandFooter, CompareMethod.Text) <> 0 _
                Or InStr(tmpBuffer, CommandHeader, CompareMethod.Text) <> 0 Then

                Try
                    ' If only a footer is present, InStr returns 0, Mid throws on a start of 0,
                    ' and the text is kept whole, so the loop then passes everything up to the
                    ' footer to ParseMessage.
                    tmpBuffer = Mid(tmpBuffer, InStr(tmpBuffer, CommandHeader, CompareMethod.Text))
                Catch ex As Exception

                End Try

                Do While InStr(tmpBuffer, CommandFooter, CompareMethod.Text) <> 0
                    Try
                        ' The length runs to the last footer character: a footer found at position
                        ' 7 takes characters 1 to 9.
                        strSingleMsg = Mid(tmpBuffer, 1, InStr(tmpBuffer, CommandFooter, CompareMethod.Text) + (Len(CommandFooter) - 1))
                    Catch ex As Exception

                    End Try

                    Try
                        tmpBuffer = Mid(tmpBuffer, InStr(tmpBuffer, CommandFooter, CompareMethod.Text) + Len(CommandFooter))
                    Catch ex As Exception

                    End Try


                    Try
                        ' Event handlers run inside RaiseEvent, so exceptions from them are
                        ' swallowed here too, and the remaining messages in the chunk are still
                        ' parsed.
                        ParseMessage(strSingleMsg)
                    Catch ex As Exception

                    End Try
                Loop

                Try
                    ' A remainder that is only whitespace is dropped instead of being carried
                    ' over.
                    If Trim(tmpBuffer) <> "" Then
                        RestBuffer = tmpBuffer
                    End If
                Catch ex As Exception

                End Try
            End If
        End Sub

        ''' <summary>
        ''' The read callback; events raised from here fire on whatever thread runs it, not
        ''' necessarily the thread that called Connect.
        ''' </summary>
        Private Sub doRead(ByVal ar As IAsyncResult)

            Dim rc As Integer
            Try
                ' If EndRead throws, rc stays 0; a stream error such as a reset is kept in
                ' ErrorMessage. A count of 0 means the stream is closed: the client disconnects
                ' and the read is not re-armed.
                rc = client.GetStream().EndRead(ar)
            Catch ex As System.IO.IOException
                ErrorMessage = ex.Message
            Catch ex As Exception

            End Try

            If rc > 0 Then
                ' The decoder holds back a multi-byte character split across two reads until
                ' its last byte arrives.
                Dim chars(myDecoder.GetCharCount(myreadBuffer, 0, rc)) As Char
                ' The array is one longer than GetCharCount because of how VB sizes arrays;
                ' GetChars returns the number of characters written, and that number sizes the
                ' string.
                Dim strReceived As String = New String(chars, 0, myDecoder.GetChars(myreadBuffer, 0, rc, chars, 0))
                RaiseEvent DebugInfo(strReceived)

                FixBuffers(strReceived)

            Else
                ' Disconnect sets ServerState to Disconnected and raises ConnectionStateChanged,
                ' both for an orderly close and for a failed EndRead.
                Disconnect()
                Exit Sub
            End If

            Try
                ' The next read is started only after the chunk has been parsed, so the buffer is
                ' not overwritten while it is being decoded.
                client.GetStream().BeginRead(myreadBuffer, 0, BYTES_TO_READ, AddressOf doRead, Nothing)
            Catch ex As Exception

            End Try

        End Sub

        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        Public Sub OnPropertyChanged(ByVal PropertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(PropertyName))
        End Sub

    End Class

End Namespace
