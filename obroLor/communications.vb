' Models remote stations, their checkpoints and their readers as bindable objects, converts them
' to and from wsDPS web-service objects, and adds simple models for settings panels and user
' messages. A station built from a wsDPS object decodes its checkpoint string into checkpoints and
' readers. Each reader points back to its checkpoint, each checkpoint to its station, and all of
' them share the station's vmRemoteManagement parent. Station ToDPSObject encodes that tree back
' into one string. Both RemoveMe methods find the matching entry in a parent list, remove it and
' ask the parent to revalidate. Setters raise change notification through OnPropertyChanged from
' mBase, including for derived read-only properties such as Icon and ToolTip.
Imports System.Collections.ObjectModel
Imports System.Windows

Partial Public Class mRemoteReaderObject
    Inherits mBase

    ''' <summary>
    ''' RemoveMe calls CheckValidation on this parent, and Clone passes it to the copy.
    ''' </summary>
    Private _MyParent As vmRemoteManagement
    Public Property MyParent() As vmRemoteManagement
        Get
            Return _MyParent
        End Get
        Set(ByVal value As vmRemoteManagement)
            _MyParent = value
        End Set
    End Property

    ''' <summary>
    ''' The checkpoint whose Readers list holds this reader, set by the station's AddReader.
    ''' RemoveMe searches this list, so the reader cannot remove itself while this is unset. Clone
    ''' does not copy it.
    ''' </summary>
    Private _MyCheckpoint As mRemoteCheckpointObject
    Public Property MyCheckpoint() As mRemoteCheckpointObject
        Get
            Return _MyCheckpoint
        End Get
        Set(ByVal value As mRemoteCheckpointObject)
            _MyCheckpoint = value
        End Set
    End Property

    ''' <summary>
    ''' Stays -1 when only the one-argument constructor is used. The wsDPS constructor assigns a
    ''' value derived from the clock, and Clone copies the source's value.
    ''' </summary>
    Public Property ReaderID As Integer = -1
    ''' <summary>
    ''' Choice lists for binding, filled by the constructors. The wsDPS constructor offers only All
    ''' for a Lite reader.
    ''' </summary>
    Public Property AllModes As New List(Of ReaderModes)
    Public Property AllTypes As New List(Of ReaderTypes)

    Private _ReaderName As String
    Public Property ReaderName() As String
        Get
            Return Me._ReaderName
        End Get
        Set(ByVal value As String)
            Me._ReaderName = value
            OnPropertyChanged("ReaderName")
        End Set
    End Property

    Private _ReaderIP As String
    Public Property ReaderIP() As String
        Get
            Return Me._ReaderIP
        End Get
        Set(ByVal value As String)
            Me._ReaderIP = value
            OnPropertyChanged("ReaderIP")
        End Set
    End Property

    Private _ReaderType As ReaderTypes = ReaderTypes.Elite
    Public Property ReaderType() As ReaderTypes
        Get
            Return _ReaderType
        End Get
        Set(ByVal value As ReaderTypes)
            _ReaderType = value
            OnPropertyChanged("ReaderType")
            ' Icon is computed from ReaderType, so its binding must be told to refresh as well.
            OnPropertyChanged("Icon")
        End Set
    End Property

    Private _ReaderMode As ReaderModes = ReaderModes.All
    Public Property ReaderMode() As ReaderModes
        Get
            Return _ReaderMode
        End Get
        Set(ByVal value As ReaderModes)
            _ReaderMode = value
            OnPropertyChanged("ReaderMode")
        End Set
    End Property

    Private _Index As Integer
    Public Property Index() As Integer
        Get
            Return Me._Index
        End Get
        Set(ByVal value As Integer)
            Me._Index = value
            OnPropertyChanged("Index")
        End Set
    End Property

    ''' <summary>
    ''' Maps the reader type to a pack-URI image path. Octal uses the SuperElite picture, and any
    ''' value not listed falls back to the Elite picture.
    ''' </summary>
    Public ReadOnly Property Icon As String
        Get
            Dim sResult As String

            Select Case ReaderType
                Case ReaderTypes.Elite
                    sResult = "/obroLor;component/Images/pelviRiaElite.png"
                Case ReaderTypes.Lite
                    sResult = "/obroLor;component/Images/pelviRiaLite.png"
                Case ReaderTypes.Octal
                    sResult = "/obroLor;component/Images/pelviRiaSuperElite.png"
                Case Else
                    sResult = "/obroLor;component/Images/pelviRiaElite.png"
            End Select

            Return sResult
        End Get
    End Property

    Dim _isVisbile As Boolean = True
    Public Property isVisbile() As Boolean
        Get
            Return _isVisbile
        End Get
        Set(value As Boolean)
            ' Notifies only on a real change, so setting the same value again triggers no binding
            ' updates.
            If _isVisbile <> value Then
                _isVisbile = value
                Me.OnPropertyChanged("isVisbile")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Matches by name and IP rather than by reference, so it removes the first reader with the
    ''' same pair. Any exception is swallowed without notice.
    ''' </summary>
    Private Sub RemoveMe()
        Try

            Dim iCount As Integer
            Dim bFound As Boolean = False
            ' Records the position here and removes after the loop, because removing inside For
            ' Each would invalidate the enumeration. When a match is found, iCount holds its
            ' zero-based index.
            For Each rd In MyCheckpoint.Readers
                If rd.ReaderName = ReaderName And rd.ReaderIP = ReaderIP Then
                    bFound = True
                    Exit For
                End If
                iCount += 1
            Next

            If bFound Then
                MyCheckpoint.Readers.RemoveAt(iCount)
                ' After the list changes, the parent is asked to revalidate, passing False.
                MyParent.CheckValidation(False)
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Copies the identity, type, mode and visibility, but not MyCheckpoint, so the copy belongs to
    ''' no checkpoint until one is assigned. The copy comes from the one-argument constructor, so
    ''' its AllModes holds all four modes even for a Lite reader.
    ''' </summary>
    Public Function Clone() As mRemoteReaderObject
        Dim result As New mRemoteReaderObject(MyParent)
        With result
            .ReaderName = ReaderName
            .ReaderIP = ReaderIP
            .ReaderID = ReaderID
            .ReaderType = ReaderType
            .ReaderMode = ReaderMode
            .isVisbile = isVisbile
        End With
        Return result
    End Function

    Public Function ToDPSObject() As obroLor.wsDPS.pelviRiaReaderObject
        ' The type is sent as its enum name, for example "Octal", which the wsDPS constructor
        ' parses back without regard to case. ReaderMode and ReaderID are not sent.
        Return New obroLor.wsDPS.pelviRiaReaderObject With {.ReaderName = ReaderName, .ReaderIP = ReaderIP, .ReaderType = ReaderType.ToString}
    End Function

    Public Property DoRemoveMe As DoRemoveMeCommand

    Private Sub WireUpCommands()
        DoRemoveMe = New DoRemoveMeCommand(Me)
    End Sub

    ''' <summary>
    ''' Builds a reader from a wsDPS object. Unlike the one-argument constructor, it fills AllModes
    ''' according to the parsed type, so the type must be set before the mode list is built.
    ''' </summary>
    Public Sub New(DF As vmRemoteManagement, cs As wsDPS.pelviRiaReaderObject)
        Me.MyParent = DF

        WireUpCommands()

        AllTypes.Add(ReaderTypes.Elite)
        AllTypes.Add(ReaderTypes.Octal)
        AllTypes.Add(ReaderTypes.Lite)

        ReaderName = cs.ReaderName
        ReaderIP = cs.ReaderIP

        ' Adds the clock fields together. For example, day 5 at 10:20:30.400 gives 5 + 10 + 20 +
        ' 30 + 400 = 465.
        ReaderID = Now.Day + Now.Hour + Now.Minute + Now.Second + Now.Millisecond

        ' Matching ignores case. Any text other than octal or lite, including an empty string,
        ' becomes Elite.
        Select Case cs.ReaderType.ToLower
            Case "octal"
                ReaderType = ReaderTypes.Octal
            Case "lite"
                ReaderType = ReaderTypes.Lite
            Case Else
                ReaderType = ReaderTypes.Elite
        End Select


        AllModes.Add(ReaderModes.All)
        ' A Lite reader is offered only All. The encoder also writes All for Lite regardless of
        ' ReaderMode.
        If ReaderType <> ReaderTypes.Lite Then
            AllModes.Add(ReaderModes.FS)
            AllModes.Add(ReaderModes.LS)
            AllModes.Add(ReaderModes.FS_LS)
        End If
        ReaderMode = ReaderModes.All
    End Sub

    ''' <summary>
    ''' Leaves ReaderType at Elite and ReaderID at -1, and offers all four modes.
    ''' DecodeCheckpointString uses this constructor and then sets the type and mode itself.
    ''' </summary>
    Public Sub New(DF As vmRemoteManagement)
        Me.MyParent = DF

        WireUpCommands()

        AllTypes.Add(ReaderTypes.Elite)
        AllTypes.Add(ReaderTypes.Octal)
        AllTypes.Add(ReaderTypes.Lite)

        AllModes.Add(ReaderModes.All)
        AllModes.Add(ReaderModes.FS)
        AllModes.Add(ReaderModes.LS)
        AllModes.Add(ReaderModes.FS_LS)
    End Sub


End Class

Partial Public Class mRemoteStationObject
    Inherits mBase

    ''' <summary>
    ''' Passed to every checkpoint and reader this station creates, and used by RemoveMe to reach
    ''' ReaderConfig and Stations.
    ''' </summary>
    Public Property MyParent As vmRemoteManagement

    ''' <summary>
    ''' These initializers run before _Icon's, so iconGrey already holds its path when _Icon copies
    ''' it.
    ''' </summary>
    Public Property iconGrey As String = "/obroLor;component/Images/Orbgray.png"
    Public Property iconRed As String = "/obroLor;component/Images/OrbRed.png"
    Public Property iconGreen As String = "/obroLor;component/Images/OrbGreen.png"
    Public Property iconYellow As String = "/obroLor;component/Images/OrbYellow.png"

    ''' <summary>
    ''' Stays -1 until EventID is set or the wsDPS constructor copies StationEventID. ToDPSObject
    ''' sends it back out.
    ''' </summary>
    Private _EventID As Integer = -1
    Private _StationGUID As String

    Private _StationName As String
    Public Property StationName() As String
        Get
            Return Me._StationName
        End Get
        Set(ByVal value As String)
            Me._StationName = value
            Me.OnPropertyChanged("StationName")
        End Set
    End Property

    ''' <summary>
    ''' The setter is public, but CheckIcon overwrites the value on every LastSeen assignment.
    ''' </summary>
    Public Property Icon() As String
        Get
            Return _Icon
        End Get
        Set(ByVal value As String)
            _Icon = value
            OnPropertyChanged("Icon")
        End Set
    End Property

    Public Property StationGUID() As String
        Get
            Return _StationGUID
        End Get
        Set(ByVal value As String)
            _StationGUID = value
            OnPropertyChanged("StationGUID")
        End Set
    End Property

    Private _Checkpoints As New ObservableCollection(Of mRemoteCheckpointObject)
    Public Property Checkpoints() As ObservableCollection(Of mRemoteCheckpointObject)
        Get
            Return _Checkpoints
        End Get
        Set(ByVal value As ObservableCollection(Of mRemoteCheckpointObject))
            _Checkpoints = value
            OnPropertyChanged("Checkpoints")
        End Set
    End Property

    Private _Index As Integer
    Public Property Index() As Integer
        Get
            Return _Index
        End Get
        Set(value As Integer)
            _Index = value
            OnPropertyChanged("Index")
        End Set
    End Property

    ''' <summary>
    ''' Starts grey. It stays grey after the constructors that do not call CheckIcon, such as the
    ''' one Clone uses, until LastSeen is set.
    ''' </summary>
    Private _Icon As String = iconGrey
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
            ' Recomputes the colour after the notifications. The Icon setter inside CheckIcon then
            ' raises its own notification.
            CheckIcon()
        End Set
    End Property

    Public ReadOnly Property LastSeenString() As String
        Get
            ' Shows only the hours, minutes and seconds parts of the TimeSpan, without days. For
            ' example, 90 seconds gives 00:01:30, and 1 day 2 hours gives 02:00:00.
            Return String.Format("{0:hh\:mm\:ss}", LastSeen)
        End Get
    End Property

    Public ReadOnly Property ToolTip() As String
        Get
            Dim sResult As String = ""
            sResult += "StationName:" & vbTab & StationName & vbNewLine
            sResult += "Lastseen:" & vbTab & vbTab & LastSeenString & vbNewLine
            Dim iCount As Integer
            ' The tag line shows the TagCount of all checkpoints added together. With no
            ' checkpoints it shows 0.
            For Each cp In Checkpoints
                iCount += cp.TagCount
            Next
            sResult += "Tags:" & vbTab & vbTab & iCount
            Return sResult
        End Get
    End Property

    Private _RemoteTagsSend As Integer
    Public Property RemoteTagsSend() As Integer
        Get
            Return Me._RemoteTagsSend
        End Get
        Set(ByVal value As Integer)
            Me._RemoteTagsSend = value
            OnPropertyChanged("RemoteTagsSend")
        End Set
    End Property

    Private _RemoteTagsSending As Integer
    Public Property RemoteTagsSending() As Integer
        Get
            Return Me._RemoteTagsSending
        End Get
        Set(ByVal value As Integer)
            Me._RemoteTagsSending = value
            OnPropertyChanged("RemoteTagsSending")
        End Set
    End Property

    Private _RemoteTagsReceived As Integer
    Public Property RemoteTagsReceived() As Integer
        Get
            Return Me._RemoteTagsReceived
        End Get
        Set(ByVal value As Integer)
            Me._RemoteTagsReceived = value
            OnPropertyChanged("RemoteTagsReceived")
        End Set
    End Property

    Private _ReaderStates As New ObservableCollection(Of mXMLReaderStateObject)
    Public Property ReaderStates() As ObservableCollection(Of mXMLReaderStateObject)
        Get
            Return Me._ReaderStates
        End Get
        Set(ByVal value As ObservableCollection(Of mXMLReaderStateObject))
            Me._ReaderStates = value
            OnPropertyChanged("ReaderStates")
        End Set
    End Property

    Private _SelectedCheckpointsListItem As String
    Public Property SelectedCheckpointsListItem() As String
        Get
            Return Me._SelectedCheckpointsListItem
        End Get
        Set(ByVal value As String)
            Me._SelectedCheckpointsListItem = value
            OnPropertyChanged("SelectedCheckpointsListItem")
        End Set
    End Property

    Dim _isVisbile As Boolean = True
    Public Property isVisbile() As Boolean
        Get
            Return _isVisbile
        End Get
        Set(value As Boolean)
            If value <> _isVisbile Then
                _isVisbile = value
                OnPropertyChanged("isVisbile")
            End If
        End Set
    End Property

    Public Property EventID() As Integer
        Get
            Return Me._EventID
        End Get
        Set(ByVal value As Integer)
            Me._EventID = value
        End Set
    End Property

    ''' <summary>
    ''' Chooses a colour from the age: under 20 s is green, 20 s up to but not including 30 s is
    ''' yellow, and 30 s or more is red. For example, 25 s gives yellow.
    ''' </summary>
    Private Sub CheckIcon()

        If _LastSeen < New TimeSpan(0, 0, 20) Then
            _Icon = iconGreen
        ElseIf _LastSeen < New TimeSpan(0, 0, 30) Then
            _Icon = iconYellow
        Else
            _Icon = iconRed
        End If

        ' Goes through the Icon property rather than the field, so bound views get the Icon
        ' notification.
        Me.Icon = _Icon

    End Sub

    Private Sub AddCheck()
        ' Index is the list count before the add, so it is the new checkpoint's zero-based
        ' position. The name comes from the currently selected list item.
        Dim newCheck As New mRemoteCheckpointObject(MyParent) With {.CheckpointName = SelectedCheckpointsListItem, .Index = Checkpoints.Count, .MyStation = Me}
        Checkpoints.Add(newCheck)
    End Sub

    ''' <summary>
    ''' Puts the reader into the first checkpoint whose name equals cpName. If none matches, it
    ''' creates and appends a new checkpoint. Either way, it sets the reader's MyCheckpoint so the
    ''' reader can later find itself.
    ''' </summary>
    Private Sub AddReader(cpName As String, newReader As mRemoteReaderObject)
        Dim trySearch As Boolean
        Dim iCount As Integer
        For Each st In Checkpoints
            If st.CheckpointName = cpName Then
                newReader.MyCheckpoint = st
                st.Readers.Add(newReader)
                trySearch = True
                Exit For
            End If
            iCount += 1
        Next

        If trySearch = False Then
            Dim newCP As New mRemoteCheckpointObject(MyParent) With {.CheckpointName = cpName, .MyStation = Me}
            newReader.MyCheckpoint = newCP
            newCP.Readers.Add(newReader)
            Checkpoints.Add(newCP)
        End If

    End Sub

    ''' <summary>
    ''' Decodes the format "name#reader`reader@name#reader", where each reader is name^ip^type^mode.
    ''' For example, "Start#R1^ip1^Octal^FS`R2^ip2^Lite^All" gives one checkpoint named Start with
    ''' two readers. Repeated checkpoint names are merged by AddReader.
    ''' </summary>
    Private Sub DecodeCheckpointString(sIn As String)

        Try
            ' Empty input leaves Checkpoints unchanged.
            If sIn <> "" Then
                Dim scheckPoints As String() = sIn.Split("@")
                For Each cp In scheckPoints 'Decode each checkpoint
                    ' A segment without "#" makes sCP(1) throw, and so does a reader with fewer
                    ' than four "^" fields. Either exception jumps to the message box.
                    Dim sCP As String() = cp.Split("#")

                    Dim CheckpointName As String = sCP(0).ToString
                    Dim AllReaders As String() = sCP(1).ToString.Split("`")
                    For Each rd In AllReaders

                        Dim oneReader As String() = rd.Split("^")
                        Dim newReader As New mRemoteReaderObject(MyParent)
                        newReader.ReaderName = oneReader(0).ToString
                        newReader.ReaderIP = oneReader(1).ToString

                        ' Type and mode matching ignore case. Unknown type text becomes Elite, and
                        ' unknown mode text becomes All.
                        Select Case oneReader(2).ToString.ToLower
                            Case "octal"
                                newReader.ReaderType = ReaderTypes.Octal
                            Case "lite"
                                newReader.ReaderType = ReaderTypes.Lite
                            Case Else
                                newReader.ReaderType = ReaderTypes.Elite
                        End Select

                        Select Case oneReader(3).ToString.ToLower
                            Case "fs"
                                newReader.ReaderMode = ReaderModes.FS
                            Case "ls"
                                newReader.ReaderMode = ReaderModes.LS
                            Case "fs_ls"
                                newReader.ReaderMode = ReaderModes.FS_LS
                            Case Else
                                newReader.ReaderMode = ReaderModes.All
                        End Select

                        AddReader(CheckpointName, newReader)

                    Next rd
                Next

            End If
        Catch ex As Exception
            ' Readers added before the failure stay in Checkpoints, so a bad string can leave the
            ' station partly filled.
            MsgBox("Unable to decode the setup string, please reformat the checkpoints." & vbNewLine & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Produces the same format that DecodeCheckpointString reads. A checkpoint with no readers is
    ''' left out entirely, so it does not survive a round trip. No checkpoints gives an empty
    ''' string.
    ''' </summary>
    Private Function EncodeCheckpointString() As String
        Dim sResult As String = ""
        If Checkpoints.Count > 0 Then 'Encode checkpoints

            For Each cp In Checkpoints
                Dim CPstring As String = ""
                If cp.Readers.Count > 0 Then 'Encode readers
                    For Each rd In cp.Readers
                        Dim Rdstring As String = rd.ReaderName & "^" & rd.ReaderIP & "^"
                        Select Case rd.ReaderType
                            Case ReaderTypes.Octal
                                Rdstring += "Octal^"
                            Case ReaderTypes.Lite
                                Rdstring += "Lite^"
                            Case Else
                                Rdstring += "Elite^"
                        End Select
                        ' Lite readers always encode mode All, whatever ReaderMode holds.
                        If rd.ReaderType = ReaderTypes.Lite Then
                            Rdstring += "All"
                        Else
                            Select Case rd.ReaderMode
                                Case ReaderModes.FS
                                    Rdstring += "FS"
                                Case ReaderModes.LS
                                    Rdstring += "LS"
                                Case ReaderModes.FS_LS
                                    Rdstring += "FS_LS"
                                Case Else
                                    Rdstring += "All"
                            End Select
                        End If

                        ' Separators are placed only between items, so there is no leading or
                        ' trailing "`" or "@".
                        If CPstring = "" Then
                            CPstring = Rdstring
                        Else
                            CPstring += "`" & Rdstring
                        End If

                    Next

                    If sResult = "" Then
                        sResult = cp.CheckpointName & "#" & CPstring
                    Else
                        sResult += "@" & cp.CheckpointName & "#" & CPstring
                    End If
                End If

            Next

        End If
        Return sResult
    End Function


    Public Function ToDPSObject() As wsDPS.RemoteStationObject

        ' The whole checkpoint tree travels as a single string in the Checkpoints field.
        Dim sCheckpoints As String = EncodeCheckpointString()
        Return New wsDPS.RemoteStationObject With {.StationEventID = EventID, .StationName = StationName, .StationGUID = StationGUID, .Checkpoints = sCheckpoints}

    End Function

    ''' <summary>
    ''' Copies the identity fields and deep-copies the checkpoints through their Clone. LastSeen,
    ''' the tag counters, ReaderStates and the selected list item are not copied, and the icon stays
    ''' grey.
    ''' </summary>
    Public Function Clone() As mRemoteStationObject
        Dim result As New mRemoteStationObject(MyParent)

        result.StationGUID = StationGUID
        result.StationName = StationName
        result.EventID = EventID
        result.isVisbile = isVisbile
        result.WireupCommands()

        For Each cp In Checkpoints
            Dim ccp As mRemoteCheckpointObject = cp.Clone
            ' Points each copied checkpoint at the new station instead of the original.
            ccp.MyStation = result
            result.Checkpoints.Add(ccp)
        Next

        Return result
    End Function

    Private Sub RemoveMe()
        Dim bStationfound As Boolean = False
        Dim iIndex As Integer
        ' Looks the station up by GUID in ReaderConfig and removes it after the loop, since
        ' removing inside For Each would break the enumeration.
        For Each s In MyParent.ReaderConfig
            If s.StationGUID = Me.StationGUID Then
                bStationfound = True
                Exit For
            End If
            iIndex += 1
        Next

        If bStationfound Then

            MyParent.ReaderConfig.RemoveAt(iIndex)
            MyParent.CheckValidation(False)

            ' Makes the matching entry in Stations visible again, then refreshes the parent's
            ' search.
            For Each rs As mRemoteStationObject In MyParent.Stations
                If rs.StationGUID = Me.StationGUID Then
                    rs.isVisbile = True
                    Exit For
                End If
            Next

            MyParent.DoSearch()

        End If
    End Sub

    Public Property DoAddCheck As DoAddCheckCommand
    Public Property DoRemoveMe As DoRemoveMeCommand

    ''' <summary>
    ''' Called by every constructor, and again by Clone, so each station gets its own command
    ''' objects bound to itself.
    ''' </summary>
    Public Sub WireupCommands()
        DoRemoveMe = New DoRemoveMeCommand(Me)
        DoAddCheck = New DoAddCheckCommand(Me)
    End Sub

    Public Property StationVisibility() As Visibility
        Get
            Return _StationVisibility
        End Get
        Set(ByVal value As Visibility)
            _StationVisibility = value
            OnPropertyChanged("StationVisibility")
        End Set
    End Property
    Private _StationVisibility As Visibility

    Public Sub New(DF As vmRemoteManagement)
        MyParent = DF
        WireupCommands()

    End Sub

    ''' <summary>
    ''' Goes through the setters, so StationName and StationGUID raise notifications.
    ''' </summary>
    Public Sub New(DF As vmRemoteManagement, sname As String, sguid As String)
        MyParent = DF
        WireupCommands()
        StationName = sname
        StationGUID = sguid
    End Sub

    Public Sub New(DF As vmRemoteManagement, cs As wsDPS.RemoteStationObject) 'Create from DPS

        MyParent = DF
        WireupCommands()
        ' Writes the backing fields directly, so no notifications fire while the object is built.
        ' Setting LastSeen to zero and calling CheckIcon starts the icon green.
        _StationName = cs.StationName
        _StationGUID = cs.StationGUID
        _LastSeen = New TimeSpan(0)
        _EventID = cs.StationEventID
        CheckIcon()

        'Lets decode the checkpoints
        DecodeCheckpointString(cs.Checkpoints)

    End Sub

End Class

#Region "Settings"
''' <summary>
''' This and each following panel class only hold their mSettings parent, and they notify when it
''' changes.
''' </summary>
Public Class mPanelTimeFormat
    Inherits mBase


    Private _MyParent As mSettings
    Public Property MyParent() As mSettings
        Get
            Return _MyParent
        End Get
        Set(ByVal value As mSettings)
            _MyParent = value
            OnPropertyChanged("MyParent")
        End Set
    End Property
    Public Sub New(DF As mSettings)
        MyParent = DF
    End Sub
End Class

Public Class mPanelGeneral
    Inherits mBase


    Private _MyParent As mSettings
    Public Property MyParent() As mSettings
        Get
            Return _MyParent
        End Get
        Set(ByVal value As mSettings)
            _MyParent = value
            OnPropertyChanged("MyParent")
        End Set
    End Property
    Public Sub New(DF As mSettings)
        MyParent = DF
    End Sub
End Class

Public Class mPanelSMSGateway
    Inherits mBase


    Private _MyParent As mSettings
    Public Property MyParent() As mSettings
        Get
            Return _MyParent
        End Get
        Set(ByVal value As mSettings)
            _MyParent = value
            OnPropertyChanged("MyParent")
        End Set
    End Property
    Public Sub New(DF As mSettings)
        MyParent = DF
    End Sub
End Class

Public Class mPanelEmail
    Inherits mBase


    Private _MyParent As mSettings
    Public Property MyParent() As mSettings
        Get
            Return _MyParent
        End Get
        Set(ByVal value As mSettings)
            _MyParent = value
            OnPropertyChanged("MyParent")
        End Set
    End Property
    Public Sub New(DF As mSettings)
        MyParent = DF
    End Sub
End Class

Public Class mPanelDigitalDisplay
    Inherits mBase


    Private _MyParent As mSettings
    Public Property MyParent() As mSettings
        Get
            Return _MyParent
        End Get
        Set(ByVal value As mSettings)
            _MyParent = value
            OnPropertyChanged("MyParent")
        End Set
    End Property
    Public Sub New(DF As mSettings)
        MyParent = DF
    End Sub
End Class

Public Class mPanelMessageFormat
    Inherits mBase


    Private _MyParent As mSettings
    Public Property MyParent() As mSettings
        Get
            Return _MyParent
        End Get
        Set(ByVal value As mSettings)
            _MyParent = value
            OnPropertyChanged("MyParent")
        End Set
    End Property
    Public Sub New(DF As mSettings)
        MyParent = DF
    End Sub
End Class

Public Class mPanelLicence
    Inherits mBase


    Private _MyParent As mSettings
    Public Property MyParent() As mSettings
        Get
            Return _MyParent
        End Get
        Set(ByVal value As mSettings)
            _MyParent = value
            OnPropertyChanged("MyParent")
        End Set
    End Property
    Public Sub New(DF As mSettings)
        MyParent = DF
    End Sub
End Class

Public Class mPanelDisplaySettings
    Inherits mBase


    Private _MyParent As mSettings
    Public Property MyParent() As mSettings
        Get
            Return _MyParent
        End Get
        Set(ByVal value As mSettings)
            _MyParent = value
            OnPropertyChanged("MyParent")
        End Set
    End Property
    Public Sub New(DF As mSettings)
        MyParent = DF
    End Sub
End Class

Public Class mPanelCloudServer
    Inherits mBase


    Private _MyParent As mSettings
    Public Property MyParent() As mSettings
        Get
            Return _MyParent
        End Get
        Set(ByVal value As mSettings)
            _MyParent = value
            OnPropertyChanged("MyParent")
        End Set
    End Property
    Public Sub New(DF As mSettings)
        MyParent = DF
    End Sub
End Class

''' <summary>
''' Pairs a message text with a MessageIcons value. The value picks one of the image paths below.
''' </summary>
Public Class mUserMessageObject
    Inherits mBase

    Private Const iconSaved As String = "/obroLor;component/Images/Save2.png"
    Private Const iconQuestion As String = "/obroLor;component/Images/Question50x50.png"
    Private Const iconError As String = "/obroLor;component/Images/Error16x16.png"
    Private Const iconInfo As String = "/obroLor;component/Images/Information.png"

    Private _Message As String
    Public Property Message() As String
        Get
            Return Me._Message
        End Get
        Set(ByVal value As String)
            Me._Message = value
            OnPropertyChanged("Message")
        End Set
    End Property

    Private _IconSelector As MessageIcons
    Public Property IconSelector() As MessageIcons
        Get
            Return Me._IconSelector
        End Get
        Set(ByVal value As MessageIcons)
            Me._IconSelector = value
            OnPropertyChanged("IconSelector")
            ' Icon is derived from IconSelector, so its binding is refreshed too.
            OnPropertyChanged("Icon")
        End Set
    End Property

    Public ReadOnly Property Icon As String
        Get
            Dim sResult As String
            Select Case IconSelector
                Case MessageIcons.icSaved
                    sResult = iconSaved
                Case MessageIcons.icError
                    sResult = iconError
                Case MessageIcons.icQuestion
                    sResult = iconQuestion
                Case MessageIcons.icInformation
                    sResult = iconInfo
                Case Else
                    ' A selector not listed here gives no image path, so no icon is shown.
                    sResult = Nothing
            End Select
            Return sResult
        End Get
    End Property

    ''' <summary>
    ''' Sets the backing fields directly, so construction raises no change notifications.
    ''' </summary>
    Public Sub New(sMessage As String, displayIcon As MessageIcons)
        Me._Message = sMessage
        Me._IconSelector = displayIcon
    End Sub

End Class

#End Region
