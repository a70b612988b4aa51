Imports System.Security.Permissions
Imports System.ComponentModel

Namespace Connector
    ''' <summary>
    ''' Base for connectors that holds their shared state: reader connection state, the unique tag
    ''' list with its counter, the time format used for display, and optional appending of raw tags
    ''' to a log file.
    ''' </summary>
    Public MustInherit Class ConnectorBase

        Implements System.ComponentModel.INotifyPropertyChanged
        Implements IDisposable
        Public Event ConnectionStateChanged()


        Public Property Dispatcher As System.Windows.Threading.Dispatcher
        Public Property LogToFile As Boolean = True
        Public Property LogFile As String = ""


        Public Bag As New Common.Toolbag

        Private _TimeFormat As Common.TagFormatStyle = Common.TagFormatStyle.HHMMSSDD
        Public Property TimeFormat As Common.TagFormatStyle
            Get
                Return _TimeFormat
            End Get
            Set(value As Common.TagFormatStyle)
                _TimeFormat = value
                OnPropertyChanged("TimeFormat")
            End Set
        End Property

        Public Sub New()
            ' Subscribes to the initial list; the UniqueTagList setter moves this subscription
            ' whenever the list is replaced.
            AddHandler _UniqueTagList.IncreaseUniqueTagCount, AddressOf evntIncreaseUniqueTagCount
        End Sub

#Region "NotifyPropertyChanged"
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        Public Sub OnPropertyChanged(PropertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
        End Sub
#End Region

        'This property gets connection state
#Region "ReaderConnectionState"
        Private _ReaderConnectionState As ReaderConnectionStates = ReaderConnectionStates.Disconnected
        Public Property ReaderConnectionState As ReaderConnectionStates
            Get
                Return _ReaderConnectionState
            End Get
            Set(value As ReaderConnectionStates)
                _ReaderConnectionState = value
                OnPropertyChanged("ReaderConnectionState")
                ' Both notifications fire on every assignment, even when the value has not
                ' changed.
                RaiseEvent ConnectionStateChanged()
            End Set
        End Property
#End Region

        'This list exposes one singular entry of every tag read
        Private _UniqueTagList As New TagUniqueList
        Public Property UniqueTagList As TagUniqueList
            Get
                Return _UniqueTagList
            End Get
            Set(value As TagUniqueList)
                ' Detaching from the old list first stops it from still increasing the count after
                ' it has been replaced; assigning Nothing leaves no subscription.
                If _UniqueTagList IsNot Nothing Then RemoveHandler _UniqueTagList.IncreaseUniqueTagCount, AddressOf evntIncreaseUniqueTagCount
                _UniqueTagList = value
                If _UniqueTagList IsNot Nothing Then AddHandler _UniqueTagList.IncreaseUniqueTagCount, AddressOf evntIncreaseUniqueTagCount
                OnPropertyChanged("UniqueTagList")
            End Set
        End Property

        'Count of all unique tags
        Private _UniqueTagCount As Integer = 0
        ''' <summary>
        ''' Counts IncreaseUniqueTagCount events rather than reading the list size, so replacing the
        ''' list does not reset it.
        ''' </summary>
        Public Property UniqueTagCount As Integer
            Get
                Return _UniqueTagCount
            End Get
            Set(value As Integer)
                _UniqueTagCount = value
                OnPropertyChanged("UniqueTagCount")
            End Set
        End Property
        Public Sub ResetUniqueTagCount()
            ' Clears only the counter; the entries in UniqueTagList stay.
            UniqueTagCount = 0
        End Sub

        'Writes tags
        Public Sub LogTagToFile(TheTag As TagObject)
            ' Logs the tag's OriginalTag text.
            LogTagToFile(TheTag.OriginalTag)
        End Sub
        Public Sub LogTagToFile(strTag As String)
            If LogToFile Then
                Try
                    ' Opens the file in append mode for each line, creating it if it does not
                    ' exist; any I/O exception is swallowed, so a logging failure never reaches
                    ' the caller.
                    Using myWriter As New IO.StreamWriter(LogFile, True)
                        myWriter.WriteLine(strTag)
                        myWriter.Flush()
                        myWriter.Close()
                    End Using
                Catch ex As Exception

                End Try
            End If
        End Sub

#Region "IncreaseUniqueTagCount"
        Private Sub evntIncreaseUniqueTagCount(ByVal iIndex As Integer)
            ' The index argument is ignored, so each event adds exactly one.
            UniqueTagCount += 1
        End Sub
#End Region

#Region "IDisposable Support"
        Private disposedValue As Boolean ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' Nothing is released here; derived classes can override this method to free their own
            ' resources.
            If Not Me.disposedValue Then

            End If
            Me.disposedValue = True
        End Sub

#Region " IDisposable Support "
        Public Sub Dispose() Implements System.IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region
#End Region
    End Class
End Namespace
