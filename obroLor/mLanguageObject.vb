' Describes one selectable language with a display name, the base name of its .xaml file and a
' flag code. The constructor resolves that file against a Languages folder beside the running
' assembly. FlagIcon turns the flag code into a component resource path. ToSaveString writes the
' three constructor inputs back out in the same order.
Imports System.ComponentModel
Imports System.IO
Imports System.Reflection


Public Class mLanguageObject
    Inherits mBase

    ''' <summary>
    ''' Keeps the file base name exactly as passed in, so ToSaveString can reproduce it even when
    ''' XMLFile was left empty.
    ''' </summary>
    Private _OriginalXML As String = ""
    Private _Name As String

    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
            OnPropertyChanged("Name")
        End Set
    End Property

    Private _XMLFile As String

    Public Property XMLFile() As String
        Get
            Return _XMLFile
        End Get
        Set(ByVal value As String)
            _XMLFile = value
            OnPropertyChanged("XMLFile")
        End Set
    End Property

    Private _Flag As String

    Public Property Flag() As String
        Get
            Return _Flag
        End Get
        Set(ByVal value As String)
            _Flag = value
            OnPropertyChanged("Flag")
        End Set
    End Property

    ''' <summary>
    ''' Resource path inside the obroLor assembly. For example, Flag "DE" gives
    ''' "/obroLor;component/Flags/de.png". Flag must not be Nothing.
    ''' </summary>
    Public ReadOnly Property FlagIcon() As String
        Get
            Return "/obroLor;component/Flags/" & Flag.ToLower & ".png"
        End Get
    End Property

    Private Property OriginalXML() As String
        Get
            Return _OriginalXML
        End Get
        Set(ByVal value As String)
            _OriginalXML = value
        End Set
    End Property

    ''' <summary>
    ''' Fields come out in constructor argument order, e.g. Name "English", file "en" and flag "GB"
    ''' give "English;en;GB".
    ''' </summary>
    Public Function ToSaveString() As String
        Return Name & ";" & OriginalXML & ";" & Flag
    End Function

    Public Sub New(ByVal sName As String, ByVal sXML As String, ByVal sFlag As String)
        _Name = sName
        _OriginalXML = sXML
        ' XMLFile gets the full path only when the file exists; otherwise it is the empty string,
        ' not Nothing.
        If File.Exists(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) & "\Languages\" & sXML & ".xaml") Then
            _XMLFile = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) & "\Languages\" & sXML & ".xaml"
        Else
            _XMLFile = ""
        End If
        _Flag = sFlag
    End Sub
    Public Overrides Function ToString() As String
        Return Name
    End Function
End Class
