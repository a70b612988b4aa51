Imports System.IO
Imports System.Security.AccessControl
Imports System.ServiceModel

Namespace GALMEREXServer
    ''' <summary>
    ''' Runs two csTCPServer instances, one for iWis on port 21001 and one for clients on port
    ''' 21000. Contestant updates from iWis land in Contestants and are forwarded to every client.
    ''' Event handlers run on csTCPServer's thread-pool threads.
    ''' </summary>
    Public Class GALMEREXServer
        Public Delegate Sub ErrorDetectedEventHandler(Message As String)
        Public Event ErrorDetected As ErrorDetectedEventHandler
        Public Delegate Sub InformationalMessageEventHandler(Message As String)
        Public Event InformationalMessage As InformationalMessageEventHandler

        ''' <summary>
        ''' Every outgoing message is header, command, separator, payload, footer; SetSort("Name")
        ''' sends "*#%SETSORT#Name%*#", and the literal messages below spell these constants out.
        ''' </summary>
        Public Const CommandHeader As String = "*#%"
        Public Const CommandFooter As String = "%*#"
        Public Const CommandPayloadSeperator As String = "#"

        Dim Server4Client As csTCPServer
        ''' <summary>
        ''' SyncContestant and DeleteContestant forward to clients only while this is True. It is
        ''' set before Listen runs, and a failed Listen is reported only through ListenError.
        ''' </summary>
        Dim Server4ClientOn As Boolean = False
        Dim Server4iWis As csTCPServer
        Dim Server4iWisOn As Boolean = False
        ''' <summary>
        ''' Entries are matched by Startnumber when iWis updates or deletes them.
        ''' </summary>
        Public Property Contestants As List(Of Contestant) = New List(Of Contestant)

        Public Property DebugOn As Boolean = False

        Public Bag As Common.Toolbag = New Common.Toolbag

        Sub StartClientServer()
            Try
                ' A running server makes this a no-op; a stopped one is replaced by a new
                ' instance, so the handlers below are attached once per instance.
                If Server4Client Is Nothing Then
                    Server4Client = New csTCPServer
                ElseIf Server4ClientOn = True Then
                    Return
                Else
                    Server4Client = Nothing
                    Server4Client = New csTCPServer
                End If


                Server4ClientOn = True
            Catch e As Exception
                MsgBox(e.Message)
            End Try

            Try
                AddHandler Server4Client.IncomingData, AddressOf handleServerIncomingData
                AddHandler Server4Client.Connected, AddressOf handleServerConnected
                AddHandler Server4Client.ConnectionError, AddressOf handleServerConnectionError
                AddHandler Server4Client.ConnectionRefused, AddressOf handleServerConnectionRefused
                AddHandler Server4Client.Disconnected, AddressOf handleServerDisconnected
                AddHandler Server4Client.DisconnectError, AddressOf handleServerDisconnectError
                AddHandler Server4Client.IncomingDataError, AddressOf handleServerIncomingDataError
                AddHandler Server4Client.ListenError, AddressOf handleServerListenError
                AddHandler Server4Client.SendDataError, AddressOf handleServerSendDataError
                AddHandler Server4Client.DataSend, AddressOf handleServerdataSend

            Catch e As Exception
                MsgBox(e.Message)
            End Try


            Try
                ' Backlog 64 on every local address. Listen catches its own exceptions and raises
                ' ListenError, which handleServerListenError logs.
                Server4Client.Listen(64, 21000, Nothing)
            Catch e As Exception
                MsgBox(e.Message)
            End Try

            ' Logged even when Listen reported an error.
            serverLogMessage("The client server has started.")

        End Sub

        Sub StopClientserver()

            ' Passing True also closes every client connection, each raising Disconnected.
            Server4Client.stopListen(True)
            Server4ClientOn = False

        End Sub

        Private Sub handleServerdataSend(Socks As Integer, Message As String)
            If DebugOn = True Then
                serverLogMessage("[" & Socks & "] - Data send: " & Message & ".")
            End If
        End Sub

        Private Sub handleServerIncomingData(Socks As Integer, ByRef strData As String)
            If DebugOn = True Then
                serverLogMessage("[" & Socks & "] - " & strData)
            End If

            ' Data that is empty once CR and LF are removed and spaces trimmed, such as a lone
            ' line end, is not parsed.
            If Trim(Replace(Replace(strData, vbCr, ""), vbLf, "")) <> "" Then
                ParseClientData(Socks, strData)
            End If
        End Sub

        ''' <summary>
        ''' Same start pattern as StartClientServer, without the Try blocks, on port 21001.
        ''' </summary>
        Sub StartiWisServer()

            If Server4iWis Is Nothing Then
                Server4iWis = New csTCPServer
            ElseIf Server4iWisOn = True Then
                Return
            Else
                Server4iWis = Nothing
                Server4iWis = New csTCPServer
            End If

            Server4iWisOn = True

            AddHandler Server4iWis.IncomingData, AddressOf handleiWisIncomingData
            AddHandler Server4iWis.Connected, AddressOf handleiWisConnected
            AddHandler Server4iWis.ConnectionError, AddressOf handleiWisConnectionError
            AddHandler Server4iWis.ConnectionRefused, AddressOf handleiWisConnectionRefused
            AddHandler Server4iWis.Disconnected, AddressOf handleiWisDisconnected
            AddHandler Server4iWis.DisconnectError, AddressOf handleiWisDisconnectError
            AddHandler Server4iWis.IncomingDataError, AddressOf handleiWisIncomingDataError
            AddHandler Server4iWis.ListenError, AddressOf handleiWisListenError
            AddHandler Server4iWis.SendDataError, AddressOf handleiWisSendDataError
            AddHandler Server4iWis.DataSend, AddressOf handleiWisdataSend

            Server4iWis.Listen(64, 21001, Nothing)

            serverLogMessage("The iWis server has started.")
        End Sub

        Sub StopiWisserver()

            If Server4iWis IsNot Nothing Then
                Server4iWis.stopListen(True)
            End If
            Server4iWisOn = False

        End Sub


        Private Sub handleiWisConnected(Socks As Integer, Remote As String)
            serverLogMessage("iWis [" & Socks & "] - " & Remote & ", connected.")

            ' Each new iWis connection empties the list and sends FULLSYNC; the list is refilled
            ' only by UPDATECONTESTANT messages that arrive later. Clients are not told about this
            ' clear.
            Contestants.Clear()

            Server4iWis.Send(Socks, "*#%FULLSYNC#NoData%*#")
        End Sub

        Private Sub handleiWisdataSend(Socks As Integer, Message As String)
            If DebugOn = True Then
                serverLogMessage("[" & Socks & "] - Data send: " & Message & ".")
            End If
        End Sub

        Private Sub handleiWisIncomingData(Socks As Integer, ByRef strData As String)
            If DebugOn = True Then
                serverLogMessage("[" & Socks & "] - " & strData)
            End If

            If Trim(Replace(Replace(strData, vbCr, ""), vbLf, "")) <> "" Then
                ParseiWisData(Socks, strData)
            End If
        End Sub

        ''' <summary>
        ''' Writes to the log file and raises InformationalMessage; an exception from either,
        ''' including one thrown by an InformationalMessage handler, is reported through LogError.
        ''' </summary>
        Private Sub serverLogMessage(strData As String)
            Try
                LogIt(strData)
                RaiseEvent InformationalMessage(strData)
            Catch ex As Exception
                LogError("Error logging data." & vbCrLf & ex.Message)
            End Try


        End Sub

        Private Sub handleiWisDisconnected(Socks As Integer)
            serverLogMessage("iWis [" & Socks & "] - Disconnected.")
        End Sub

        Private Sub handleiWisIncomingDataError(Socks As Integer, Message As String)
            LogError("iWis [" & Socks & "] - ERROR: " & Message)
        End Sub

        Private Sub handleiWisListenError(Message As String)
            LogError("iWis Server Error: " & Message)
        End Sub

        Private Sub handleiWisSendDataError(Socks As Integer, Message As String)
            LogError("iWis [" & Socks & "] - SEND ERROR: " & Message)
        End Sub

        Private Sub handleiWisDisconnectError(Socks As Integer, Message As String)
            LogError("iWis [" & Socks & "] - DISCONNECT ERROR: " & Message)
        End Sub

        Private Sub handleiWisConnectionRefused(Message As String)
            LogError("iWis Connection refused: " & Message)
        End Sub

        Private Sub handleiWisConnectionError(Socks As Integer, Message As String)
            LogError("iWis [" & Socks & "] - Server Connection Error: " & Message)
        End Sub

        Private Sub handleServerConnected(Socks As Integer, Remote As String)
            serverLogMessage("Client [" & Socks & "] - " & Remote & ", connected.")

        End Sub

        Private Sub handleServerDisconnected(Socks As Integer)
            serverLogMessage("Client [" & Socks & "] - Disconnected.")
        End Sub

        Private Sub handleServerIncomingDataError(Socks As Integer, Message As String)
            LogError("Client [" & Socks & "] - ERROR: " & Message)
        End Sub

        Private Sub handleServerListenError(Message As String)
            LogError("Client Server Error: " & Message)
        End Sub

        Private Sub handleServerSendDataError(Socks As Integer, Message As String)
            LogError("Client [" & Socks & "] - SEND ERROR: " & Message)
        End Sub

        Private Sub handleServerDisconnectError(Socks As Integer, Message As String)
            LogError("Client [" & Socks & "] - DISCONNECT ERROR: " & Message)
        End Sub

        Private Sub handleServerConnectionRefused(Message As String)
            LogError("Client Connection refused: " & Message)
        End Sub

        Private Sub handleServerConnectionError(Socks As Integer, Message As String)
            LogError("Client [" & Socks & "] - Server Connection Error: " & Message)
        End Sub

        ''' <summary>
        ''' The Socket parameter is a connection number and is not used here; commands not listed
        ''' are ignored without a message.
        ''' </summary>
        Private Sub ParseiWisData(Socket As Integer, Payload As String)
            Dim cmd As New CommandObject(Payload)

            If cmd.ErrorMsg = "" Then


                Select Case cmd.Command
                    Case "UPDATECONTESTANT"
                        Dim cont As New Contestant(cmd.Payload)

                        SyncContestant(cont)
                    Case "CLEARCONTESTANTS"
                        Contestants.Clear()
                        ' Clears the local list and tells every client to clear as well.
                        Server4Client.SendAll("*#%CLEARCONTESTANTS#Nodata%*#")

                    Case "DELETECONTESTANT"
                        Dim cont As New Contestant(cmd.Payload)

                        DeleteContestant(cont)

                End Select
            Else
                LogError("iWis Error on creating command." & vbCrLf & cmd.ErrorMsg)
            End If
        End Sub

        Private Sub ParseClientData(Socket As Integer, Payload As String)
            Dim cmd As New CommandObject(Payload)


            If cmd.ErrorMsg = "" Then


                Select Case cmd.Command
                    Case "FULLSYNC"
                        ' The reply goes to the asking connection only, in the order SYNCSTART,
                        ' one sync string per contestant, SYNCEND. Each Send is separate, but TCP
                        ' may deliver several joined in one receive.
                        Server4Client.Send(Socket, "*#%SYNCSTART#Nodata%*#")
                        For Each cont In Contestants
                            Server4Client.Send(Socket, cont.ToSyncString)
                        Next
                        Server4Client.Send(Socket, "*#%SYNCEND#Nodata%*#")
                    Case "QUERYCONTESTANT"
                        For Each cont In Contestants
                            ' Matches by Tag, or by start number when the payload is numeric, so
                            ' "12" finds tag "12" or start number 12. Only the first match is
                            ' sent, and a miss sends nothing.
                            If cont.Tag = cmd.Payload OrElse (IsNumeric(cmd.Payload) AndAlso cont.Startnumber = CDbl(cmd.Payload)) Then
                                Server4Client.Send(Socket, cont.ToSyncString)
                                Exit For
                            End If
                        Next
                    Case "TIMESYNC"
                        ' The reply payload is this machine's local time Now, in .NET ticks of 100
                        ' nanoseconds.
                        Server4Client.Send(Socket, "*#%TIMESYNC#" & Now.Ticks.ToString & CommandFooter)
                End Select
            Else
                LogError("Client Error on creating command." & vbCrLf & cmd.ErrorMsg)
            End If
        End Sub

        Private Sub SyncContestant(Cont As Contestant)
            Try
                Dim matchfound As Boolean = False

                ' The first entry with the same Startnumber takes in the update through Merge;
                ' with no such entry the incoming object itself is added.
                For Each contestant In Contestants
                    If contestant.Startnumber = Cont.Startnumber Then
                        'Sync with the found contestant
                        contestant.Merge(Cont)
                        matchfound = True
                        Exit For
                    End If
                Next

                If matchfound = False Then
                    'Add the contestant to the list
                    Contestants.Add(Cont)
                End If
            Catch ex As Exception
            End Try

            'Send all to all clients
            Try
                If Server4ClientOn = True Then
                    ' What is sent is the incoming Cont's sync string, not the merged entry.
                    Server4Client.SendAll(Cont.ToSyncString)
                End If
            Catch ex As Exception
                LogError("Unable to send update." & ex.Message)
            End Try


        End Sub

        Private Sub DeleteContestant(cs As Contestant)
            Try
                Dim index = 0
                ' index counts the entries before the first one with the same start number.
                For Each contestant In Contestants
                    If contestant.Startnumber = cs.Startnumber Then
                        Exit For
                    End If
                    index = index + 1
                Next
                If index > -1 Then
                    Contestants.RemoveAt(index)
                End If
            Catch ex As Exception

            End Try

            'Send all to all clients
            Try
                If Server4ClientOn = True Then
                    ' The delete is sent to clients whether or not a local entry was removed,
                    ' since failures above are swallowed.
                    Server4Client.SendAll(cs.ToDeleteString)
                End If
            Catch ex As Exception
                LogError("Unable to send update." & ex.Message)
            End Try

        End Sub

        ''' <summary>
        ''' Public entry points that do the same as the iWis UPDATECONTESTANT and DELETECONTESTANT
        ''' messages.
        ''' </summary>
        Sub iWisUpdateContestant(Cont As Contestant)
            SyncContestant(Cont)
        End Sub

        Sub iWisDeleteContestant(Cont As Contestant)
            DeleteContestant(Cont)
        End Sub

        Sub ClearContestantsFromClient()
            Contestants.Clear()
            Server4Client.SendAll("*#%CLEARCONTESTANTS#NoData%*#")
        End Sub

        Sub SetSort(SortString As String)
            Server4Client.SendAll("*#%SETSORT#" & SortString & CommandFooter)
        End Sub

        Sub SetRunningTime(DistanceName As String, StartDate As Date)
            ' The payload holds two values separated by ";": the distance name, then the start
            ' time in ticks.
            Server4Client.SendAll("*#%SETRUNNINGTIME#" & DistanceName & ";" & StartDate.Ticks.ToString & CommandFooter)
        End Sub

        Sub RemoveRunningTime(DistanceName As String)
            Server4Client.SendAll("*#%REMOVERUNNINGTIME#" & DistanceName & CommandFooter)
        End Sub

        Sub SetMode(newMode As ScoreboardState)
            ' The mode is sent as the enum member's name from ToString.
            Server4Client.SendAll("*#%SETMODE#" & newMode.ToString & CommandFooter)
        End Sub

        Private Sub LogIt(strMessage)
            Try


                ' Appends one line per call to GALMEREXLog.txt in the folder New creates, opening
                ' and closing the file each time.
                Using LogWriter = New IO.StreamWriter(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\GALMEREXServer\GALMEREXLog.txt", True)
                    LogWriter.WriteLine(strMessage)
                    LogWriter.Flush()
                    LogWriter.Close()
                End Using
            Catch e As Exception
                ' A write failure raises ErrorDetected directly rather than going through
                ' LogError, so it cannot loop back into LogIt.
                RaiseEvent ErrorDetected("Error saving logfile." & vbCrLf & e.Message)
            End Try
        End Sub

        Private Sub LogError(strMessage As String)
            LogIt(strMessage)
            ' Errors go both to the log file and to ErrorDetected listeners.
            RaiseEvent ErrorDetected(strMessage)
        End Sub

        Sub New()

            ' Handlers can only be attached after New returns, so an ErrorDetected raised here
            ' reaches no handler.
            If Not System.IO.Directory.Exists(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) & "\GALMEREXServer\") Then
                Try
                    System.IO.Directory.CreateDirectory(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) & "\GALMEREXServer")
                Catch e As Exception
                    LogError("Unable to create log folder, no logging!" & vbCrLf & e.Message)
                End Try
            End If

        End Sub

        Sub StartServers()
            ' The client server starts first, so Server4ClientOn is already True when iWis updates
            ' start to arrive and they are forwarded.
            StartClientServer()
            StartiWisServer()
        End Sub
    End Class
End Namespace
