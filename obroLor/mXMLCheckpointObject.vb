' Represents one checkpoint: a name, an index, a tag count and an observable list of reader
' entries that share the same mSettings owner. An instance is either built empty or filled from a
' list of wsDPS reader states. Clone produces a new checkpoint with cloned readers. Both
' constructors create the add-reader command first, so DoXMLAddReader is set as soon as the object
' exists.
Imports System.Collections.ObjectModel
Imports System.ComponentModel

Partial Public Class mXMLCheckpointObject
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
    Private _CheckpointName As String

    Public Property CheckpointName() As String
        Get
            Return _CheckpointName
        End Get
        Set(ByVal value As String)
            _CheckpointName = value
            OnPropertyChanged("CheckpointName")
        End Set
    End Property

    Private _Readers As New ObservableCollection(Of mXMLReaderObject)

    Public Property Readers() As ObservableCollection(Of mXMLReaderObject)
        Get
            Return _Readers
        End Get
        Set(ByVal value As ObservableCollection(Of mXMLReaderObject))
            _Readers = value
            OnPropertyChanged("Readers")
        End Set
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

    Private _TagCount As Integer = 0

    Public Property TagCount() As Integer
        Get
            Return _TagCount
        End Get
        Set(ByVal value As Integer)
            _TagCount = value
            OnPropertyChanged("TagCount")
            OnPropertyChanged("ToolTip")
        End Set
    End Property

    ''' <summary>
    ''' Builds two tab-aligned lines, the name on the first and the count on the second. The
    ''' TagCount setter raises a change for this property, so bindings refresh when the count moves.
    ''' </summary>
    Public ReadOnly Property ToolTip() As String
        Get
            Dim sToolTip As String = ""
            sToolTip = sToolTip & "CheckpointName:" & vbTab & vbTab & CheckpointName & vbNewLine
            sToolTip = sToolTip & "Tagcount:" & vbTab & vbTab & TagCount
            Return sToolTip
        End Get
    End Property

    ''' <summary>
    ''' MyParent and Index are not carried over. The copy's readers come from
    ''' mXMLReaderObject.Clone, so adding to or removing from one collection leaves the other
    ''' unchanged.
    ''' </summary>
    Public Function Clone() As mXMLCheckpointObject
        Dim cItmOut As New mXMLCheckpointObject
        cItmOut.TagCount = TagCount
        cItmOut.CheckpointName = CheckpointName
        For Each itm In Readers
            cItmOut.Readers.Add(itm.Clone)
        Next
        Return cItmOut
    End Function

#Region "Commands"
    Public Property DoXMLAddReader() As DoXMLAddReaderCommand
        Get
            Return _DoXMLAddReader
        End Get
        Set(ByVal value As DoXMLAddReaderCommand)
            _DoXMLAddReader = value
        End Set
    End Property
    Private _DoXMLAddReader As DoXMLAddReaderCommand

    ''' <summary>
    ''' Both constructors call this, so every instance they build has DoXMLAddReader set; the
    ''' command is given this checkpoint.
    ''' </summary>
    Private Sub WireupCommands()
        DoXMLAddReader = New DoXMLAddReaderCommand(Me)
    End Sub
#End Region

    Public Sub New()
        WireupCommands()
    End Sub

    ''' <summary>
    ''' Readers is replaced with a new collection before it is filled, and each reader state becomes
    ''' an mXMLReaderObject with DF as its owner. Passing Nothing for NewReaders makes the For Each
    ''' throw a NullReferenceException.
    ''' </summary>
    Public Sub New(ByVal sCheckpointNBame As String, NewReaders As List(Of wsDPS.ReaderStateObject), DF As mSettings)
        WireupCommands()
        MyParent = DF
        CheckpointName = sCheckpointNBame
        Readers = New ObservableCollection(Of mXMLReaderObject)
        For Each RD In NewReaders
            Readers.Add(New mXMLReaderObject(RD, DF))
        Next
    End Sub

End Class
