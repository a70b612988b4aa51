' Backs the form that adds, edits or removes a reader in the main window's NewiPicos list. A
' reader comes either from the constructor, readied by SetEdit, or from SetNewReader by type. In
' both cases its IPChanged event starts an asynchronous ping, whose result sets the status text,
' icon and after-ping section. SaveReader and DeleteReader match list entries by pelviRiaGUID,
' then save the whole list through the parent and close the form. The Ping object is created once
' in the constructor and reused for every ping.
Imports DalleNix
Imports System.Net.NetworkInformation
Imports System.Windows
Imports System.Windows.Input

Partial Public Class vmNewiPicoForm
    Inherits mBase

    ''' <summary>
    ''' Pack URIs to images in this assembly: gray before any reply, green on success, red on
    ''' failure.
    ''' </summary>
    Private Const iconGray As String = "/obroLor;component/Images/OrbGray.png"
    Private Const iconGreen As String = "/obroLor;component/Images/OrbGreen.png"
    Private Const iconRed As String = "/obroLor;component/Images/OrbRed.png"
    ''' <summary>
    ''' Owns the NewiPicos list, the event folder setting and the handlers wired to saved readers.
    ''' </summary>
    Private MyParent As vmMainWindow
    Private MyForm As frmNewiPicoForm
    Private MyPing As System.Net.NetworkInformation.Ping
    Private _pelviRiaReader As mNewiPicoBase
    ''' <summary>
    ''' Collapsed until a reader is set through SetEdit or SetNewReader.
    ''' </summary>
    Private _SaveVisibility As Visibility = Visibility.Collapsed
    Private _PingResponseTime As Long = 0
    Private _PingState As String = "NotPinged"
    Private _PingStateString As String = "Reader not detected"
    Private _PingIcon As String = iconGray
    ''' <summary>
    ''' Hidden rather than collapsed, so the section keeps its layout space until a successful ping.
    ''' </summary>
    Private _AfterPingVisibility As Visibility = Visibility.Hidden

    Public Property pelviRiaReader() As mNewiPicoBase
        Get
            Return _pelviRiaReader
        End Get
        Set(ByVal value As mNewiPicoBase)
            _pelviRiaReader = value
            OnPropertyChanged("pelviRiaReader")
        End Set
    End Property

    Public Property PingResponseTime() As Long
        Get
            Return _PingResponseTime
        End Get
        Set(ByVal value As Long)
            _PingResponseTime = value
            OnPropertyChanged("PingResponseTime")
        End Set
    End Property

    Public Property PingState() As String
        Get
            Return _PingState
        End Get
        Set(ByVal value As String)
            _PingState = value
            OnPropertyChanged("PingState")
        End Set
    End Property

    Public Property PingStateString() As String
        Get
            Return _PingStateString
        End Get
        Set(ByVal value As String)
            _PingStateString = value
            OnPropertyChanged("PingStateString")
        End Set
    End Property

    Public Property PingIcon() As String
        Get
            Return _PingIcon
        End Get
        Set(ByVal value As String)
            _PingIcon = value
            OnPropertyChanged("PingIcon")
        End Set
    End Property

    ''' <summary>
    ''' Readies an existing reader passed to the constructor. The constructor does not subscribe to
    ''' IPChanged, so this is where pings are attached when editing. Does nothing when no reader is
    ''' set.
    ''' </summary>
    Public Sub SetEdit()
        If pelviRiaReader IsNot Nothing Then
            AddHandler pelviRiaReader.IPChanged, AddressOf PingReader
            SaveVisibility = Visibility.Visible
            pelviRiaReader.StartEdit()
        End If
    End Sub


    ''' <summary>
    ''' Each known type builds a fresh reader in the event folder and subscribes PingReader to it.
    ''' An unknown type leaves the current reader and the Save visibility unchanged.
    ''' </summary>
    Public Sub SetNewReader(ByVal NewReader As ReaderTypes)
        Select Case NewReader
            Case ReaderTypes.Lite
                pelviRiaReader = New mNewiPicoLite(MyParent.Settings.EventFolder, MyParent)
                AddHandler pelviRiaReader.IPChanged, AddressOf PingReader
                SaveVisibility = Visibility.Visible
            Case ReaderTypes.Elite
                pelviRiaReader = New mNewiPicoElite(MyParent.Settings.EventFolder, MyParent)
                AddHandler pelviRiaReader.IPChanged, AddressOf PingReader
                SaveVisibility = Visibility.Visible
            Case ReaderTypes.Octal
                pelviRiaReader = New mNewiPicoOctal(MyParent.Settings.EventFolder, MyParent)
                AddHandler pelviRiaReader.IPChanged, AddressOf PingReader
                SaveVisibility = Visibility.Visible
            Case ReaderTypes.Remote
                pelviRiaReader = New mNewiPicoRemote(MyParent.Settings.EventFolder, MyParent)
                AddHandler pelviRiaReader.IPChanged, AddressOf PingReader
                SaveVisibility = Visibility.Visible
            Case Else


        End Select


    End Sub

    ''' <summary>
    ''' A reader is identified by pelviRiaGUID. A match is merged into the existing list entry;
    ''' otherwise the clone is appended. The list is saved and the form closed even when no reader
    ''' is set.
    ''' </summary>
    Public Sub SaveReader()
        If pelviRiaReader IsNot Nothing Then
            Dim ReaderFound As Boolean = False
            Dim IndexForReader As Integer
            ' first, see if this reader has already been set
            For Each D As mNewiPicoBase In MyParent.NewiPicos
                If D.pelviRiaGUID = pelviRiaReader.pelviRiaGUID Then
                    ReaderFound = True
                    Exit For
                End If
                IndexForReader += 1
            Next
            If ReaderFound Then
                MyParent.NewiPicos(IndexForReader).Merge(pelviRiaReader)
            Else
                ' The object returned by Clone is appended. The three parent handlers are then
                ' attached to that appended entry, found at the last index, not to the form's
                ' reader.
                MyParent.NewiPicos.Add(pelviRiaReader.Clone)
                AddHandler MyParent.NewiPicos(MyParent.NewiPicos.Count - 1).evtReceiveTag, AddressOf MyParent.evtReceiveTag
                AddHandler MyParent.NewiPicos(MyParent.NewiPicos.Count - 1).RemoveMe, AddressOf MyParent.evtRemoveNewiPico
                AddHandler MyParent.NewiPicos(MyParent.NewiPicos.Count - 1).EditMe, AddressOf MyParent.evtEditiPico
            End If
        End If
        MyParent.SaveiPicos()
        MyForm.CloseMe()
    End Sub

    ''' <summary>
    ''' Removes the entry with the same pelviRiaGUID. With no match the list is unchanged but is
    ''' still saved, and the form still closes.
    ''' </summary>
    Public Sub DeleteReader()
        If pelviRiaReader IsNot Nothing Then
            Dim ReaderFound As Boolean = False
            Dim IndexForReader As Integer
            ' first, see if this reader has already been set
            For Each D As mNewiPicoBase In MyParent.NewiPicos
                If D.pelviRiaGUID = pelviRiaReader.pelviRiaGUID Then
                    ReaderFound = True
                    Exit For
                End If
                IndexForReader += 1
            Next
            If ReaderFound Then
                ' A connected reader is disconnected before it leaves the list.
                If MyParent.NewiPicos(IndexForReader).IsConnected Then MyParent.NewiPicos(IndexForReader).Disconnect()
                MyParent.NewiPicos.RemoveAt(IndexForReader)
            End If
        End If
        MyParent.SaveiPicos()
        MyForm.CloseMe()
    End Sub


    ''' <summary>
    ''' Starts a ping to the reader's IPAddress and passes the address as user state; the reply
    ''' arrives in Ping_Completed. Exceptions from SendAsync, such as a ping still in progress or an
    ''' unusable address, are swallowed, so the status stays as it was.
    ''' </summary>
    Private Sub PingReader()
        Try
            MyPing.SendAsync(pelviRiaReader.IPAddress, pelviRiaReader.IPAddress)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' On success the round-trip time is shown in milliseconds, so a reply of 4 becomes Ping time:
    ''' 4ms. The icon then turns green, the reader's AfterPing runs and the after-ping section
    ''' appears. Any other status shows a red icon with time 0 and leaves AfterPingVisibility as it
    ''' was. If the ping failed or was cancelled, e.Reply can be Nothing, and the resulting
    ''' exception is caught.
    ''' </summary>
    Private Sub Ping_Completed(sender As Object, e As PingCompletedEventArgs)
        Try
            PingState = e.Reply.Status.ToString
            If e.Reply.Status = IPStatus.Success Then
                PingResponseTime = e.Reply.RoundtripTime
                PingStateString = "Ping time: " & PingResponseTime & "ms"
                PingIcon = iconGreen
                pelviRiaReader.AfterPing()
                AfterPingVisibility = Visibility.Visible
            Else
                PingResponseTime = 0
                PingStateString = "Unable to connect"
                PingIcon = iconRed

            End If
        Catch ex As Exception

        End Try
    End Sub

#Region "Commands in VB are clumsy - need to create a command for each function"
    Private _DoSaveiPico As DoSaveiPicoCommand
    Public Property DoSaveiPico() As DoSaveiPicoCommand
        Get
            Return _DoSaveiPico
        End Get
        Set(ByVal value As DoSaveiPicoCommand)
            _DoSaveiPico = value
        End Set
    End Property

    Private _DoDeleteiPico As DoDeleteiPicoCommand
    Public Property DoDeleteiPico() As DoDeleteiPicoCommand
        Get
            Return _DoDeleteiPico
        End Get
        Set(ByVal value As DoDeleteiPicoCommand)
            _DoDeleteiPico = value
        End Set
    End Property

    Private Sub WireUpCommands()
        DoSaveiPico = New DoSaveiPicoCommand(Me)
        DoDeleteiPico = New DoDeleteiPicoCommand(Me)
    End Sub

    ' Define Save pelviRia command
#If False Then ' Repeat of the fuller copy in vmNewiPicoForm.Commands.vb (with its CanExecute checks), which is the one built.
    Public Class DoSaveiPicoCommand
        Implements ICommand

        Private _TargetViewModel As vmNewiPicoForm

        Public Sub New(ByVal targetViewModel As vmNewiPicoForm)
            _TargetViewModel = targetViewModel
        End Sub

        Public Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
            Return True ' Assumes command is always executable, but can toggle this by adding logic returning true / false
        End Function

        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        Public Sub Execute(ByVal parameter As Object) Implements ICommand.Execute
            _TargetViewModel.SaveReader()
        End Sub

    End Class
#End If

    ' Define Delete pelviRia command
#If False Then ' Repeat of the fuller copy in vmNewiPicoForm.Commands.vb (with its CanExecute checks), which is the one built.
    Public Class DoDeleteiPicoCommand
        Implements ICommand

        Private _TargetViewModel As vmNewiPicoForm

        Public Sub New(ByVal targetViewModel As vmNewiPicoForm)
            _TargetViewModel = targetViewModel
        End Sub

        Public Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
            Return True ' Assumes command is always executable, but can toggle this by adding logic returning true / false
        End Function

        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        Public Sub Execute(ByVal parameter As Object) Implements ICommand.Execute
            _TargetViewModel.DeleteReader()
        End Sub

    End Class
#End If

#End Region

    ' define Save Visibility

    Public Property SaveVisibility() As Visibility
        Get
            Return _SaveVisibility
        End Get
        Set(ByVal value As Visibility)
            _SaveVisibility = value
            OnPropertyChanged("SaveVisibility")
        End Set
    End Property

    Public Property AfterPingVisibility() As Visibility
        Get
            Return _AfterPingVisibility
        End Get
        Set(ByVal value As Visibility)
            _AfterPingVisibility = value
            OnPropertyChanged("AfterPingVisibility")
        End Set
    End Property

    ''' <summary>
    ''' The selected reader goes straight into the field, so no change notification is raised and no
    ''' IPChanged handler is attached; SetEdit does that. The Ping and its completion handler are
    ''' set up once here.
    ''' </summary>
    Public Sub New(ByVal DF As vmMainWindow, ByVal SelectedReader As mNewiPicoBase, ByVal Form As frmNewiPicoForm)
        MyParent = DF
        MyForm = Form
        WireUpCommands()
        _pelviRiaReader = SelectedReader
        MyPing = New System.Net.NetworkInformation.Ping()
        AddHandler MyPing.PingCompleted, AddressOf Ping_Completed

    End Sub

End Class
