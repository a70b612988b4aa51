' Models a station as a set of named checkpoints, each holding readers, together with its live
' state: the age since it was last seen, remote tag counters and per-reader states. Stations are
' built blank, from a name and GUID, from a wsDPS.RemoteStationObject whose packed checkpoint
' string is decoded, or from a wsDPS.RemoteStationStateObject. ToDPSObject packs the checkpoints
' back into that string format. Assigning LastSeen recomputes the status icon and IsOnline through
' CheckIcon. The Merge overloads copy counters and age into an existing station and update reader
' states that match by name. Assigning MyParent hands the parent to the checkpoints present at
' that moment.
Imports System.Collections.ObjectModel
Imports Microsoft.Win32

Partial Public Class mXMLStationObject
    Inherits mBase
    ''' <summary>
    ''' Resource paths into the obroLor assembly; CheckIcon switches Icon among the grey, green,
    ''' yellow and red paths.
    ''' </summary>
    Private _iconGrey As String = "/obroLor;component/Images/Orbgray.png"
    Public Property iconGrey() As String
        Get
            Return _iconGrey
        End Get
        Set(ByVal value As String)
            _iconGrey = value
        End Set
    End Property
    Private _iconRed As String = "/obroLor;component/Images/OrbRed.png"
    Public Property iconRed() As String
        Get
            Return _iconRed
        End Get
        Set(ByVal value As String)
            _iconRed = value
        End Set
    End Property
    Private _iconGreen As String = "/obroLor;component/Images/OrbGreen.png"
    Public Property iconGreen() As String
        Get
            Return _iconGreen
        End Get
        Set(ByVal value As String)
            _iconGreen = value
        End Set
    End Property
    Private _iconYellow As String = "/obroLor;component/Images/OrbYellow.png"
    Public Property iconYellow() As String
        Get
            Return _iconYellow
        End Get
        Set(ByVal value As String)
            _iconYellow = value
        End Set
    End Property
    Private _MyParent As mSettings
    Public Property MyParent() As mSettings
        Get
            Return _MyParent
        End Get
        Set(ByVal value As mSettings)
            ' Only checkpoints already in the collection receive the parent, and only when it is
            ' not Nothing. Checkpoints added later, or a replaced collection, are not updated by
            ' this setter.
            _MyParent = value
            OnPropertyChanged("MyParent")
            If Not _MyParent Is Nothing Then
                For Each cpObj As mXMLCheckpointObject In Checkpoints
                    cpObj.MyParent = _MyParent
                Next
            End If
        End Set
    End Property
    Private _StationName As String
    Public Property StationName() As String
        Get
            Return _StationName
        End Get
        Set(ByVal value As String)
            _StationName = value
            OnPropertyChanged("StationName")
            ' MainCheckpoint falls back to StationName, so a name change can change it as well.
            OnPropertyChanged("MainCheckpoint")
        End Set
    End Property
    ''' <summary>
    ''' Field initializers run in declaration order, so _iconGrey is already set here; a station
    ''' shows grey until CheckIcon first runs.
    ''' </summary>
    Private _Icon As String = iconGrey
    Public Property Icon() As String
        Get
            Return _Icon
        End Get
        Set(ByVal value As String)
            _Icon = value
            OnPropertyChanged("Icon")
        End Set
    End Property
    Private _StationGUID As String
    Public Property StationGUID() As String
        Get
            Return _StationGUID
        End Get
        Set(ByVal value As String)
            _StationGUID = value
            OnPropertyChanged("StationGUID")
        End Set
    End Property
    Private _Checkpoints As New ObservableCollection(Of mXMLCheckpointObject)
    Public Property Checkpoints() As ObservableCollection(Of mXMLCheckpointObject)
        Get
            Return _Checkpoints
        End Get
        Set(ByVal value As ObservableCollection(Of mXMLCheckpointObject))
            _Checkpoints = value
            OnPropertyChanged("Checkpoints")
            OnPropertyChanged("MainCheckpoint")
        End Set
    End Property
    ''' <summary>
    ''' Gives the first checkpoint's name, or StationName when there are none. Adding to the
    ''' existing collection raises no MainCheckpoint change; only replacing Checkpoints or renaming
    ''' the station does.
    ''' </summary>
    Public ReadOnly Property MainCheckpoint() As String
        Get
            If Checkpoints Is Nothing Then Return StationName
            If Checkpoints.Count = 0 Then Return StationName
            Return Checkpoints(0).CheckpointName
        End Get
    End Property
    Private _Index As Integer
    Public Property Index() As Integer
        Get
            Return _Index
        End Get
        Set(ByVal value As Integer)
            _Index = value
            OnPropertyChanged("Index")
        End Set
    End Property
    Private _LastSeen As TimeSpan
    Public Property LastSeen() As TimeSpan
        Get
            Return _LastSeen
        End Get
        Set(ByVal value As TimeSpan)
            _LastSeen = value
            OnPropertyChanged("LastSeen")
            OnPropertyChanged("LastSeenString")
            OnPropertyChanged("ToolTip")
            ' LastSeenString and ToolTip both derive from LastSeen, so they are notified before
            ' the icon is recomputed.
            CheckIcon()
        End Set
    End Property
    Public Property IsOnline As Boolean = False
    Public ReadOnly Property LastSeenString() As String
        Get
            ' The hours field covers only 0–23 and days are dropped. For example, 1 day 2:03:04
            ' shows as "02:03:04".
            Return String.Format("{0:hh\:mm\:ss}", LastSeen)
        End Get
    End Property
    Public ReadOnly Property ToolTip() As String
        Get
            Dim sOut As String = ""
            sOut &= "StationName:" & vbTab & StationName & vbNewLine
            sOut &= "Lastseen:" & vbTab & vbTab & LastSeenString & vbNewLine
            ' The tag total is summed over every checkpoint on each read. For example, checkpoints
            ' with 5 and 7 tags show "Tags: 12".
            Dim tags As Integer
            For Each cpObj As mXMLCheckpointObject In Checkpoints
                tags += cpObj.TagCount
            Next
            sOut &= "Tags:" & vbTab & vbTab & tags
            Return sOut
        End Get
    End Property
    Private _RemoteTagsSend As Integer
    Public Property RemoteTagsSend() As Integer
        Get
            Return _RemoteTagsSend
        End Get
        Set(ByVal value As Integer)
            _RemoteTagsSend = value
            OnPropertyChanged("RemoteTagsSend")
        End Set
    End Property
    Private _RemoteTagsSending As Integer
    Public Property RemoteTagsSending() As Integer
        Get
            Return _RemoteTagsSending
        End Get
        Set(ByVal value As Integer)
            _RemoteTagsSending = value
            OnPropertyChanged("RemoteTagsSending")
        End Set
    End Property
    Private _RemoteTagsReceived As Integer
    Public Property RemoteTagsReceived() As Integer
        Get
            Return _RemoteTagsReceived
        End Get
        Set(ByVal value As Integer)
            _RemoteTagsReceived = value
            OnPropertyChanged("RemoteTagsReceived")
        End Set
    End Property
    Private _ReaderStates As New ObservableCollection(Of mXMLReaderStateObject)
    Public Property ReaderStates() As ObservableCollection(Of mXMLReaderStateObject)
        Get
            Return _ReaderStates
        End Get
        Set(ByVal value As ObservableCollection(Of mXMLReaderStateObject))
            _ReaderStates = value
            OnPropertyChanged("ReaderStates")
        End Set
    End Property
    Public Property EventID As Integer = -1
    ''' <summary>
    ''' Starts at 20, so a station whose first check is already 30 seconds or older turns red
    ''' immediately. A green check resets it to 0.
    ''' </summary>
    Private NoReds As Integer = 20
    ''' <summary>
    ''' Under 20 s gives green and online. From 20 s up to 30 s gives yellow, leaving the counter
    ''' and IsOnline unchanged. From 30 s on, the counter is incremented and red with offline
    ''' applies only once it exceeds 1. For example, after a green check at 35 s the counter goes
    ''' 0→1 and the icon stays as it was; at the next check at 40 s it goes 1→2 and the icon turns
    ''' red.
    ''' </summary>
    Private Sub CheckIcon()
        If LastSeen < New TimeSpan(0, 0, 20) Then
            Icon = iconGreen
            NoReds = 0
            If IsOnline = False Then
                IsOnline = True
            End If
            Exit Sub
        End If
        If LastSeen < New TimeSpan(0, 0, 30) Then
            Icon = iconYellow
            Exit Sub
        End If
        NoReds += 1
        If NoReds > 1 Then
            Icon = iconRed
            If IsOnline = True Then
                IsOnline = False
            End If
            Exit Sub
        End If
    End Sub
    ''' <summary>
    ''' Copies identity, event and parent, and gives each checkpoint its own Clone. LastSeen, the
    ''' remote counters and ReaderStates are not copied. MyParent is set while the new Checkpoints
    ''' is still empty, so the setter's loop reaches none of the cloned checkpoints. The
    ''' parameterless constructor leaves the commands unset, hence the explicit WireupCommands.
    ''' </summary>
    Public Function Clone() As mXMLStationObject
        Dim newObj As New mXMLStationObject
        newObj.StationGUID = StationGUID
        newObj.StationName = StationName
        newObj.EventID = EventID
        newObj.MyParent = MyParent
        newObj.WireupCommands()
        For Each cpObj As mXMLCheckpointObject In Checkpoints
            newObj.Checkpoints.Add(cpObj.Clone)
        Next
        Return newObj
    End Function
    ''' <summary>
    ''' Appends the reader to the first checkpoint whose name equals cpName. When none matches, it
    ''' creates a new checkpoint with that name at the end, so checkpoints keep the order in which
    ''' their names first appear.
    ''' </summary>
    Private Sub AddReader(ByVal cpName As String, ByVal newReader As mXMLReaderObject)
        Dim pnt As New Integer
        Dim Added As Boolean = False
        For Each cpObj In Checkpoints
            If cpObj.CheckpointName = cpName Then
                cpObj.Readers.Add(newReader)
                Added = True
                Exit For
            End If
            pnt += 1
        Next
        If Added = False Then
            Dim newCP As New mXMLCheckpointObject
            newCP.CheckpointName = cpName
            newCP.Readers.Add(newReader)
            Checkpoints.Add(newCP)
        End If
    End Sub
    ''' <summary>
    ''' Nothing replaces Readers with a fresh empty collection and an empty list clears the existing
    ''' one. Any other list is appended to the readers already present, without clearing them.
    ''' </summary>
    Private Sub AddReadersToCheckpoint(ByVal csCC As mXMLCheckpointObject, ByVal csList As List(Of wsDPS.pelviRiaReaderObject))
        If csList Is Nothing Then
            csCC.Readers = New ObservableCollection(Of mXMLReaderObject)
            Exit Sub
        End If
        If csList.Count = 0 Then
            csCC.Readers.Clear()
            Exit Sub
        End If
        For Each csReader In csList
            csCC.Readers.Add(New mXMLReaderObject(csReader, MyParent))
        Next
    End Sub
    ''' <summary>
    ''' Readers get whatever MyParent holds at decode time. Checkpoints are added through AddReader,
    ''' so a name repeated across "@" parts merges into one checkpoint. On failure, the checkpoints
    ''' and readers added before the bad part remain.
    ''' </summary>
    Private Sub DecodeCheckpointString(ByVal sIn As String)
        Try
            ' In Visual Basic, comparing Nothing to "" is True, so both an empty and a missing
            ' string leave Checkpoints unchanged.
            If sIn = "" Then Exit Sub
            'format ==> chkName#Readers{@chkName#Readers}
            '      Readers ==> readerName^readerIP^readertype^readerMode{`readerName^readerIP^readertype^readerMode}

            Dim tmpStr() As String = sIn.Split("@")
            For Each s As String In tmpStr
                Dim sStr() As String = s.Split("#")

                Dim chkName As String = sStr(0).ToString
                Dim rStr() As String = sStr(1).ToString.Split("`")
                For Each r As String In rStr
                    Dim sReader() As String = r.Split("^")
                    Dim newReader As New mXMLReaderObject(MyParent)
                    newReader.ReaderName = sReader(0).ToString
                    newReader.ReaderIP = sReader(1).ToString
                    ' Type and mode are matched after lowercasing, so "OCTAL" and "octal" both
                    ' work. Unknown types fall back to Elite and unknown modes to All.
                    Dim typ As String = sReader(2).ToString.ToLower
                    Select Case typ
                        Case "octal"
                            newReader.ReaderType = ReaderTypes.Octal
                        Case "lite"
                            newReader.ReaderType = ReaderTypes.Lite
                        Case Else
                            newReader.ReaderType = ReaderTypes.Elite
                    End Select
                    Dim mode As String = sReader(3).ToString.ToLower
                    Select Case mode
                        Case "fs"
                            newReader.ReaderMode = ReaderModes.FS
                        Case "ls"
                            newReader.ReaderMode = ReaderModes.LS
                        Case "fs_ls"
                            newReader.ReaderMode = ReaderModes.FS_LS
                        Case Else
                            newReader.ReaderMode = ReaderModes.All
                    End Select
                    AddReader(chkName, newReader)
                Next
            Next
        Catch ex As Exception
            MsgBox("Unable to decode the setup string, please reformat the checkpoints." & vbNewLine & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' The inverse of DecodeCheckpointString: "@" separates checkpoints, "#" separates a checkpoint
    ''' name from its readers, "`" separates readers and "^" separates reader fields. Checkpoints
    ''' with no readers are left out entirely, because "Name#" could not be decoded. Names and IPs
    ''' must not contain these four characters, or decoding splits them differently.
    ''' </summary>
    Private Function EncodeCheckpointString() As String
        Dim sOut As String = ""
        If Checkpoints.Count > 0 Then
            For Each cpObj In Checkpoints
                Dim sReaders As String = ""
                If cpObj.Readers.Count > 0 Then
                    For Each rObj In cpObj.Readers
                        Dim sReader As String = rObj.ReaderName & "^" & rObj.ReaderIP & "^"
                        Select Case rObj.ReaderType
                            Case ReaderTypes.Lite
                                sReader &= "Lite^"
                            Case ReaderTypes.Octal
                                sReader &= "Octal^"
                            Case Else
                                sReader &= "Elite^"
                        End Select
                        ' Lite readers are always written with mode All, whatever ReaderMode
                        ' holds, so a round trip resets their mode.
                        If rObj.ReaderType = ReaderTypes.Lite Then
                            sReader &= "All"
                        Else
                            Select Case rObj.ReaderMode
                                Case ReaderModes.FS
                                    sReader &= "FS"
                                Case ReaderModes.LS
                                    sReader &= "LS"
                                Case ReaderModes.FS_LS
                                    sReader &= "FS_LS"
                                Case Else
                                    sReader &= "All"
                            End Select
                        End If
                        If sReaders = "" Then
                            sReaders = sReader
                        Else
                            sReaders &= "`" & sReader
                        End If
                    Next
                    If sOut = "" Then
                        sOut = cpObj.CheckpointName & "#" & sReaders
                    Else
                        sOut &= "@" & cpObj.CheckpointName & "#" & sReaders
                    End If
                End If
            Next
        End If
        Return sOut
    End Function
    ''' <summary>
    ''' Packs identity, EventID and the encoded checkpoints; the constructor taking a
    ''' RemoteStationObject reads them back.
    ''' </summary>
    Public Function ToDPSObject() As obroLor.wsDPS.RemoteStationObject
        Dim newObj As New wsDPS.RemoteStationObject
        newObj.StationEventID = EventID
        newObj.StationName = StationName
        newObj.StationGUID = StationGUID
        newObj.Checkpoints = EncodeCheckpointString()
        Return newObj
    End Function
    Public Sub Merge(cs As wsDPS.RemoteStationStateObject)
        RemoteTagsReceived = cs.TagsReceived
        RemoteTagsSend = cs.TagsSend
        RemoteTagsSending = cs.TagsSending
        ' A single-argument Date treats cs.LastSeen as ticks, so LastSeen becomes its age relative
        ' to the local Now, and the setter then updates the icon. For example, a value 25 seconds
        ' old gives yellow.
        Dim newdte As New Date(cs.LastSeen)
        LastSeen = Now - newdte

        ' Each incoming reader updates only the first local state with the same name. Unmatched
        ' incoming readers are ignored, and no states are added or removed. Only the exact text
        ' "Connected" counts as connected; StationConnected is set True here but never reset.
        For Each crs As wsDPS.ReaderStateObject In cs.Readers
            For Each rs As mXMLReaderStateObject In ReaderStates
                If rs.ReaderName = crs.ReaderName Then
                    If crs.ReaderState = "Connected" Then
                        rs.StationConnected = True
                        rs.ReaderState = ReaderConnectionStates.Connected
                    Else
                        rs.ReaderState = ReaderConnectionStates.Disconnected
                    End If
                    rs.TagCount = crs.ReaderTagsRead
                    rs.IsOnCharger = crs.OnCharger
                    rs.TxA = crs.TxA
                    rs.TxB = crs.TxB
                    rs.BattVoltage = crs.BattVolt
                    rs.TempCPU = crs.CPUTemp
                    rs.ReaderLaptopTimeDiff = crs.ReaderlaptopTimeDiff
                    Exit For
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' The same matching as the overload above, but only the connection state and TagCount are
    ''' copied; battery, temperature, Tx and time-difference values are not.
    ''' </summary>
    Public Sub Merge(cs As mXMLStationObject)
        RemoteTagsReceived = cs.RemoteTagsReceived
        RemoteTagsSend = cs.RemoteTagsSend
        RemoteTagsSending = cs.RemoteTagsSending
        LastSeen = cs.LastSeen

        For Each crs As mXMLReaderStateObject In cs.ReaderStates
            For Each rs As mXMLReaderStateObject In ReaderStates
                If rs.ReaderName = crs.ReaderName Then
                    If crs.ReaderState = ReaderConnectionStates.Connected Then
                        rs.StationConnected = True
                        rs.ReaderState = ReaderConnectionStates.Connected
                    Else
                        rs.ReaderState = ReaderConnectionStates.Disconnected
                    End If
                    rs.TagCount = crs.TagCount
                    Exit For
                End If
            Next
        Next
    End Sub
#Region "Commands"
    Public Property DoXMLAddCheckpoint() As DoXMLAddCheckpointCommand
        Get
            Return m_DoXMLAddCheckpoint
        End Get
        Set(value As DoXMLAddCheckpointCommand)
            m_DoXMLAddCheckpoint = value
        End Set
    End Property
    Private m_DoXMLAddCheckpoint As DoXMLAddCheckpointCommand
    Public Property DoXMLRemoveStation() As DoXMLRemoveStationCommand
        Get
            Return m_DoXMLRemoveStation
        End Get
        Set(value As DoXMLRemoveStationCommand)
            m_DoXMLRemoveStation = value
        End Set
    End Property
    Private m_DoXMLRemoveStation As DoXMLRemoveStationCommand
    Public Property DoXMLAddStation() As DoXMLAddStationCommand
        Get
            Return m_DoXMLAddStation
        End Get
        Set(value As DoXMLAddStationCommand)
            m_DoXMLAddStation = value
        End Set
    End Property
    Private m_DoXMLAddStation As DoXMLAddStationCommand
    Public Property DoXMLDeleteStation() As DoXMLDeleteStationCommand
        Get
            Return m_DoXMLDeleteStation
        End Get
        Set(value As DoXMLDeleteStationCommand)
            m_DoXMLDeleteStation = value
        End Set
    End Property
    Private m_DoXMLDeleteStation As DoXMLDeleteStationCommand
    ''' <summary>
    ''' Public so that Clone can wire a station built with the parameterless constructor. Each
    ''' command receives this station.
    ''' </summary>
    Public Sub WireupCommands()
        DoXMLAddCheckpoint = New DoXMLAddCheckpointCommand(Me)
        DoXMLRemoveStation = New DoXMLRemoveStationCommand(Me)
        DoXMLAddStation = New DoXMLAddStationCommand(Me)
        DoXMLDeleteStation = New DoXMLDeleteStationCommand(Me)
    End Sub
#End Region
#Region "Props & Methods"
    Private _StationVisibility As System.Windows.Visibility
    Public Property StationVisibility() As System.Windows.Visibility
        Get
            Return _StationVisibility
        End Get
        Set(value As System.Windows.Visibility)
            _StationVisibility = value
            OnPropertyChanged("StationVisibility")
        End Set
    End Property


    ''' <summary>
    ''' Leaves every command Nothing until WireupCommands is called; Checkpoints and ReaderStates
    ''' still come from their field initializers.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Goes through the property setters, so change notifications fire.
    ''' </summary>
    Public Sub New(ByVal sname As String, ByVal sguid As String)
        WireupCommands()
        StationName = sname
        StationGUID = sguid
    End Sub
    ''' <summary>
    ''' Backing fields are set directly, so no notifications fire and the LastSeen setter does not
    ''' run; CheckIcon is therefore called explicitly. With an age of 0 the station starts green and
    ''' online.
    ''' </summary>
    Public Sub New(cs As wsDPS.RemoteStationObject)
        WireupCommands()
        _StationName = cs.StationName
        _StationGUID = cs.StationGUID
        _LastSeen = New TimeSpan(0)
        _EventID = cs.StationEventID
        CheckIcon()
        Checkpoints = New ObservableCollection(Of mXMLCheckpointObject)
        ReaderStates = New ObservableCollection(Of mXMLReaderStateObject)

        ' Runs after both collections are replaced, so decoded checkpoints land in the fresh
        ' collection.
        DecodeCheckpointString(cs.Checkpoints)
    End Sub
    Public Sub New(cs As wsDPS.RemoteStationStateObject, DF As vmMainWindow)
        WireupCommands()
        _StationName = cs.StationName
        _StationGUID = cs.StationGUID
        ' A state older than 30 seconds turns red at once here, because NoReds starts at 20.
        _LastSeen = Now - New Date(cs.LastSeen)
        _EventID = -1
        CheckIcon()
        Checkpoints = New ObservableCollection(Of mXMLCheckpointObject)
        ReaderStates = New ObservableCollection(Of mXMLReaderStateObject)

        For Each sLine As wsDPS.CheckpointStateObject In cs.StationCheckpoints
            ' Checkpoints carry only their names; readers are not attached here.
            Checkpoints.Add(New mXMLCheckpointObject(sLine.CheckpointName, Nothing, Nothing))
        Next
        For Each csReader As wsDPS.ReaderStateObject In cs.Readers
            ' Every reader starts as "Disconnected", and its checkpoint is set to its own name
            ' until a Merge updates its state.
            Dim readerstate As mXMLReaderStateObject = New mXMLReaderStateObject(DF, csReader.ReaderIP, "Disconnected", csReader.ReaderName, 1, 0)
            readerstate.StationGUID = cs.StationGUID
            readerstate.ReaderCheckpoint = readerstate.ReaderName
            ReaderStates.Add(readerstate)
        Next
    End Sub
    Public Sub New(cs As wsDPS.RemoteStationStateObject, DF As mSettings)
        WireupCommands()
        _StationName = cs.StationName
        _StationGUID = cs.StationGUID
        ' The same as the first Merge: LastSeen is the age since cs.LastSeen.
        ' EventID keeps its initial -1, and ReaderStates stays empty.
        _LastSeen = Now - New Date(cs.LastSeen)
        CheckIcon()
        Checkpoints = New ObservableCollection(Of mXMLCheckpointObject)
        For Each scp As wsDPS.CheckpointStateObject In cs.StationCheckpoints
            ' Each incoming checkpoint must carry Readers, since ToList on Nothing throws. The
            ' readers are built with the given mSettings.
            Checkpoints.Add(New mXMLCheckpointObject(scp.CheckpointName, scp.Readers.ToList, DF))
        Next
    End Sub
#End Region
End Class
