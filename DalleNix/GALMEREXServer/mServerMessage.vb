' Holds one server message: command type, payload text, socket number, error text and an optional
' contestant. The string constructor parses framed text shaped like "*#%COMMAND#payload%*#" into a
' GALMEREXCommandType and a payload. The other constructors build a message directly from a
' command value or from a contestant. Clone copies a message, taking the contestant constructor's
' path whenever a contestant is present.
Imports System.Data

Namespace GALMEREXServer
Public Class mServerMessage
    ''' <summary>
    ''' Header and footer are each three characters long, and ParsePayload's Mid(tmpline, 4) relies
    ''' on that length to strip the header.
    ''' </summary>
    Private Const CommandHeader As String = "*#%"
    Private Const CommandFooter As String = "%*#"
    ''' <summary>
    ''' Only the first separator splits the command from the payload, so the payload itself may
    ''' contain further "#" characters.
    ''' </summary>
    Private Const CommandPayloadSeperator As String = "#"

    ''' <summary>
    ''' Keeps the enum's zero value unless the parser or a constructor assigns it.
    ''' </summary>
    Private _GALMEREXCommand As GALMEREXCommandType
    Public Property GALMEREXCommand As GALMEREXCommandType
        Get
            Return _GALMEREXCommand
        End Get
        Set(ByVal value As GALMEREXCommandType)
            _GALMEREXCommand = value
        End Set
    End Property

    Private _Payload As String
    Public Property Payload As String
        Get
            Return _Payload
        End Get
        Set(ByVal value As String)
            _Payload = value
        End Set
    End Property

    Private _Socket As Integer
    Public Property Socket As Integer
        Get
            Return _Socket
        End Get
        Set(value As Integer)
            _Socket = value
        End Set
    End Property

    ''' <summary>
    ''' Each constructor sets this to "", and ParsePayload appends its parse errors to it.
    ''' </summary>
    Private _ErrorMsg As String
    Public Property ErrorMsg As String
        Get
            Return _ErrorMsg
        End Get
        Set(value As String)
            _ErrorMsg = value
        End Set
    End Property

    ''' <summary>
    ''' Only the contestant constructor sets this; Clone checks it to decide how to build the copy.
    ''' </summary>
    Private _Contestant As DalleNix.Common.mContestantObject
    Public Property Contestant As DalleNix.Common.mContestantObject
        Get
            Return _Contestant
        End Get
        Set(value As DalleNix.Common.mContestantObject)
            _Contestant = value
        End Set
    End Property

    ''' <summary>
    ''' Empty or whitespace input, or a string missing the header or footer, leaves GALMEREXCommand at
    ''' its default and ErrorMsg empty. Only the first header and first footer are used.
    ''' </summary>
    Private Sub ParsePayload(ByVal StringPayload As String)
        If Trim(StringPayload) <> "" Then
            Try
                Dim tmpendPosition As Integer
                Dim tmpStartPosition As Integer

                ' InStr is 1-based and returns 0 when the text is not found. If the footer comes
                ' before the header, the Mid length is negative and Mid throws; the inner Catch
                ' turns that into "Payload or Header corrupt."
                tmpendPosition = InStr(StringPayload, CommandFooter, CompareMethod.Text)
                If tmpendPosition <> 0 Then
                    tmpStartPosition = InStr(StringPayload, CommandHeader, CompareMethod.Text)
                    If tmpStartPosition <> 0 Then
                        Dim tmpline As String = ""
                        Dim tmpCmd As String

                        Try
                            ' The length end - start counts from the header. With the header at
                            ' position 1, a footer at 16 gives 15 chars, "*#%FULLSYNC#abc".
                            tmpline = Mid(StringPayload, tmpStartPosition, tmpendPosition - tmpStartPosition)
                            ' Drops the three header characters, so "*#%FULLSYNC#abc" becomes
                            ' "FULLSYNC#abc".
                            tmpline = Mid(tmpline, 4)
                            ' With "FULLSYNC#abc", the separator is at 9, so the command is the
                            ' first 8 characters, "FULLSYNC", upper-cased to make matching
                            ' case-insensitive. Without a "#", the length is -1, Mid throws, and
                            ' the inner Catch handles it.
                            tmpCmd = Mid(tmpline, 1, (InStr(tmpline, CommandPayloadSeperator, CompareMethod.Text) - 1)).ToUpper
                            ' Gives "abc" for the example. Payload is assigned before the Select,
                            ' so an unknown command still keeps its payload.
                            Payload = Mid(tmpline, InStr(tmpline, CommandPayloadSeperator, CompareMethod.Text) + 1)
                            Select Case tmpCmd
                                Case "FULLSYNC"
                                    Me.GALMEREXCommand = GALMEREXCommandType.FullSync
                                ' QUERYCONTESTANT and UPDATECONTESTANT both map to
                                ' LocalUpdateContestant, so the two cannot be told apart after
                                ' parsing.
                                Case "QUERYCONTESTANT"
                                    Me.GALMEREXCommand = GALMEREXCommandType.LocalUpdateContestant
                                Case "TIMESYNC"
                                    Me.GALMEREXCommand = GALMEREXCommandType.TimeSync
                                Case "IDENTIFICATION"
                                    Me.GALMEREXCommand = GALMEREXCommandType.Identification
                                Case "SETRUNNINGTIME"
                                    Me.GALMEREXCommand = GALMEREXCommandType.SetClock
                                Case "ADDRUNNINGTIME"
                                    Me.GALMEREXCommand = GALMEREXCommandType.AddClock
                                Case "REMOVERUNNINGTIME"
                                    Me.GALMEREXCommand = GALMEREXCommandType.RemoveClock
                                Case "SETDISPLAYTYPE"
                                    Me.GALMEREXCommand = GALMEREXCommandType.SetDisplayType
                                Case "REMOVEDISTANCE"
                                    Me.GALMEREXCommand = GALMEREXCommandType.RemoveDistance
                                Case "UPDATECONTESTANT"
                                    Me.GALMEREXCommand = GALMEREXCommandType.LocalUpdateContestant
                                Case "ADDCONTESTANT"
                                    Me.GALMEREXCommand = GALMEREXCommandType.AddContestant
                                Case "ADDCONTESTANTS"
                                    Me.GALMEREXCommand = GALMEREXCommandType.AddContestants
                                Case "STARTSYNC"
                                    Me.GALMEREXCommand = GALMEREXCommandType.StartSync
                                Case "ENDSYNC"
                                    Me.GALMEREXCommand = GALMEREXCommandType.EndSync
                                Case "DISPUPDATECONTESTANT"
                                    Me.GALMEREXCommand = GALMEREXCommandType.UpdateContestantToDisplay
                                Case Else
                                    ' An unknown command becomes TimeSync. ErrorMsg is assigned
                                    ' here, replacing its value, where the Catch blocks append.
                                    Me.GALMEREXCommand = GALMEREXCommandType.TimeSync
                                    Me.ErrorMsg = "Unknown command"
                            End Select
                        Catch ex As Exception
                            ' Appends the raw input after the message, so the log shows the exact
                            ' text that failed.
                            Me.ErrorMsg &= "Payload or Header corrupt." & vbCrLf & StringPayload
                        End Try
                    End If
                End If
            Catch ex As Exception
                ' Catches any failure outside the inner Try, adding only the exception text.
                Me.ErrorMsg &= ex.Message
            End Try
        End If
    End Sub

    ''' <summary>
    ''' A message with a contestant is rebuilt through the contestant constructor. That resets
    ''' GALMEREXCommand to LocalUpdateContestant, leaves Payload unset and shares the same
    ''' contestant reference.
    ''' </summary>
    Public Function Clone() As mServerMessage
        Dim tmp As mServerMessage
        If Me.Contestant IsNot Nothing Then
            tmp = New mServerMessage(Me.Contestant)
        Else
            tmp = New mServerMessage
            tmp.GALMEREXCommand = Me.GALMEREXCommand
            tmp.Payload = Me.Payload
        End If
        tmp.Socket = Me.Socket
        tmp.ErrorMsg = Me.ErrorMsg
        Return tmp
    End Function

    Public Sub New()
        Me.ErrorMsg = ""
    End Sub

    ''' <summary>
    ''' ErrorMsg and Socket are set before parsing, so a parse error is appended to "" and the
    ''' socket is kept even when parsing fails.
    ''' </summary>
    Public Sub New(ByVal iSocket As Integer, ByVal StringToParse As String)
        Me.ErrorMsg = ""
        Me.Socket = iSocket
        Call ParsePayload(StringToParse)
    End Sub

    Public Sub New(ByVal csCommand As CommandType, ByVal sPayload As String, ByVal iSocket As Integer)
        Me.ErrorMsg = ""
        ' CType converts between the two enums by their underlying numeric value, so each
        ' CommandType value lands on whichever GALMEREXCommandType has the same number.
        Me.GALMEREXCommand = CType(csCommand, GALMEREXCommandType)
        Me.Payload = sPayload
        Me.Socket = iSocket
    End Sub

    ''' <summary>
    ''' Payload stays Nothing and Socket stays 0 unless the caller sets them afterwards.
    ''' </summary>
    Public Sub New(ByVal cs As DalleNix.Common.mContestantObject)
        Me.ErrorMsg = ""
        _GALMEREXCommand = GALMEREXCommandType.LocalUpdateContestant
        _Contestant = cs
    End Sub

End Class
End Namespace
