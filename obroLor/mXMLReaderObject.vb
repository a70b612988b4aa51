' Holds one reader's settings within a checkpoint, together with the lists of types and modes that
' are offered for binding. An instance comes either from the owner-only constructor, which offers
' every mode, or from a wsDPS reader object. In the second case the reader's ReaderType text is
' mapped to the enum, and that type decides which modes are offered. ToDPSObject and ToDPSObject2
' turn the name, address and type back into wsDPS objects. Each constructor stores the mSettings
' owner and creates the delete command.
Partial Public Class mXMLReaderObject
    Inherits mBase
    Private _MyParent As mSettings
    Public Property MyParent() As mSettings
        Get
            Return _MyParent
        End Get
        Set(value As mSettings)
            _MyParent = value
        End Set
    End Property
    Private _ReaderName As String

    Public Property ReaderName() As String
        Get
            Return _ReaderName
        End Get
        Set(ByVal value As String)
            _ReaderName = value
            OnPropertyChanged("ReaderName")
        End Set
    End Property

    Private _ReaderIP As String
    Public Property ReaderIP() As String
        Get
            Return _ReaderIP
        End Get
        Set(ByVal value As String)
            _ReaderIP = value
            OnPropertyChanged("ReaderIP")
        End Set
    End Property

    ''' <summary>
    ''' Elite is the default type and also the fallback for any unrecognised type text in the wsDPS
    ''' constructors.
    ''' </summary>
    Private _ReaderType As ReaderTypes = ReaderTypes.Elite
    Public Property ReaderType() As ReaderTypes
        Get
            Return _ReaderType
        End Get
        Set(ByVal value As ReaderTypes)
            _ReaderType = value
            OnPropertyChanged("ReaderType")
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

    ''' <summary>
    ''' The wsDPS constructors fill this from the clock, and Clone copies it across.
    ''' </summary>
    Private _ReaderID As Integer
    Public Property ReaderID() As Integer
        Get
            Return _ReaderID
        End Get
        Set(ByVal value As Integer)
            _ReaderID = value
        End Set
    End Property

    ''' <summary>
    ''' The constructors fill this list. The owner-only constructor always adds all four modes,
    ''' while the wsDPS constructors add FS, LS and FS_LS only for non-Elite readers.
    ''' </summary>
    Private _AllModes As New List(Of ReaderModes)

    Public Property AllModes() As List(Of ReaderModes)
        Get
            Return _AllModes
        End Get
        Set(ByVal value As List(Of ReaderModes))
            _AllModes = value
        End Set
    End Property

    Private _AllTypes As New List(Of ReaderTypes)

    Public Property AllTypes() As List(Of ReaderTypes)
        Get
            Return _AllTypes
        End Get
        Set(ByVal value As List(Of ReaderTypes))
            _AllTypes = value
        End Set
    End Property

    Private _Index As Integer
    Public Property Index() As Integer
        Get
            Return _Index
        End Get
        Set(value As Integer)
            _Index = value
            Onpropertychanged("Index")
        End Set
    End Property

    ''' <summary>
    ''' The copy goes through the owner-only constructor, so it offers all four modes whatever its
    ''' ReaderType. Its Index is not copied, and it gets a new delete command of its own.
    ''' </summary>
    Public Function Clone() As mXMLReaderObject
        Return New mXMLReaderObject(MyParent) With {.ReaderName = ReaderName, .ReaderIP = ReaderIP, .ReaderID = ReaderID, .ReaderType = ReaderType, .ReaderMode = ReaderMode}
    End Function

    ''' <summary>
    ''' Only the name, address and type cross over. The type is sent as its enum name, e.g. "Octal",
    ''' which the wsDPS constructors read back case-insensitively to the same type.
    ''' </summary>
    Private Function ToDPSObject2() As wsDPS.pelviRiaReaderObject
        Return New wsDPS.pelviRiaReaderObject With {.ReaderName = Me.ReaderName, .ReaderIP = Me.ReaderIP, .ReaderType = ReaderType.ToString}
    End Function
    Private Function ToDPSObject() As wsDPS.ReaderStateObject
        Return New wsDPS.ReaderStateObject With {.ReaderName = ReaderName, .ReaderIP = ReaderIP, .ReaderType = ReaderType.ToString}
    End Function

#Region "Commands"
    Public Property DoDeleteReader() As DoDeleteReaderCommand
        Get
            Return _DoDeleteReader
        End Get
        Set(ByVal value As DoDeleteReaderCommand)
            _DoDeleteReader = value
        End Set
    End Property
    Private _DoDeleteReader As DoDeleteReaderCommand

    Private Sub WireUpCommands()
        DoDeleteReader = New DoDeleteReaderCommand(Me)
    End Sub
#End Region

    ''' <summary>
    ''' ReaderType and ReaderMode keep their field defaults, Elite and All, while the type list gets
    ''' all three types.
    ''' </summary>
    Public Sub New(ByVal DF As mSettings)
        MyParent = DF
        WireUpCommands()
        AllModes.Add(ReaderModes.All)
        AllModes.Add(ReaderModes.FS)
        AllModes.Add(ReaderModes.LS)
        AllModes.Add(ReaderModes.FS_LS)
        AllTypes.Add(ReaderTypes.Elite)
        AllTypes.Add(ReaderTypes.Octal)
        AllTypes.Add(ReaderTypes.Lite)
    End Sub

    Public Sub New(ByVal cs As wsDPS.pelviRiaReaderObject, DF As mSettings)
        MyParent = DF
        WireUpCommands()
        AllTypes.Add(ReaderTypes.Elite)
        AllTypes.Add(ReaderTypes.Octal)
        AllTypes.Add(ReaderTypes.Lite)
        ReaderName = cs.ReaderName
        ReaderIP = cs.ReaderIP
        ' Adds up the current clock parts, e.g. day 5 at 14:30:12.250 gives 5 + 14 + 30 + 12 + 250
        ' = 311. The result always falls between 1 and 1171 (31 + 23 + 59 + 59 + 999).
        ReaderID = Now.Day + Now.Hour + Now.Minute + Now.Second + Now.Millisecond
        ' Matching ignores case, so "Octal" and "OCTAL" both give Octal, and anything else,
        ' including "Elite", gives Elite. A ReaderType of Nothing makes ToLower throw a
        ' NullReferenceException.
        Select Case cs.ReaderType.ToLower
            Case "octal"
                ReaderType = ReaderTypes.Octal
            Case "lite"
                ReaderType = ReaderTypes.Lite
            Case Else
                ReaderType = ReaderTypes.Elite
        End Select
        ' This must come after the type mapping above, because an Elite reader is offered only All
        ' while Octal and Lite readers get all four modes.
        AllModes.Add(ReaderModes.All)
        If ReaderType <> ReaderTypes.Elite Then
            AllModes.Add(ReaderModes.FS)
            AllModes.Add(ReaderModes.LS)
            AllModes.Add(ReaderModes.FS_LS)
        End If
        ' All is in every mode list built here, so after this reset the selected mode is always
        ' one of the offered ones.
        ReaderMode = ReaderModes.All
    End Sub
    ''' <summary>
    ''' Same mapping as the pelviRiaReaderObject constructor, applied to ReaderStateObject.
    ''' </summary>
    Public Sub New(ByVal cs As wsDPS.ReaderStateObject, DF As mSettings)
        MyParent = DF
        WireUpCommands()
        AllTypes.Add(ReaderTypes.Elite)
        AllTypes.Add(ReaderTypes.Octal)
        AllTypes.Add(ReaderTypes.Lite)
        ReaderName = cs.ReaderName
        ReaderIP = cs.ReaderIP
        ReaderID = Now.Day + Now.Hour + Now.Minute + Now.Second + Now.Millisecond
        Select Case cs.ReaderType.ToLower
            Case "octal"
                ReaderType = ReaderTypes.Octal
            Case "lite"
                ReaderType = ReaderTypes.Lite
            Case Else
                ReaderType = ReaderTypes.Elite
        End Select
        AllModes.Add(ReaderModes.All)
        If ReaderType <> ReaderTypes.Elite Then
            AllModes.Add(ReaderModes.FS)
            AllModes.Add(ReaderModes.LS)
            AllModes.Add(ReaderModes.FS_LS)
        End If
        ReaderMode = ReaderModes.All
    End Sub
End Class
