' View model for a form that creates a new event through the DPS web service client. The
' constructor stores the parent window, wires the make-event command, and prefills the licence
' count and event name from the parent's Settings, ignoring failures in either step. CreateEvent
' builds an EventObject from EventName and EventDate and sends it through UpdateEvent. On a
' positive returned id, it appends the event to the parent's list, selects it, decrements the web
' licence count and closes the form; otherwise it shows an error box. MyForm must be assigned
' before a successful CreateEvent, because that path calls CloseMe on it.
Option Compare Text
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows.Input

Partial Public Class vmAddNewXMLEvent
    Inherits mBase


#Region "Declarations"
    Private _MyParent As vmMainWindow
    Public Property MyParent As vmMainWindow
        Get
            Return _MyParent
        End Get
        Set(value As vmMainWindow)
            _MyParent = value
        End Set
    End Property
    Private _MyForm As frmAddNewXMLEvent
    Public Property MyForm As frmAddNewXMLEvent
        Get
            Return _MyForm
        End Get
        Set(value As frmAddNewXMLEvent)
            _MyForm = value
        End Set
    End Property

    ''' <summary>
    ''' This default stays only if the constructor cannot read a folder name from
    ''' Settings.EventFolder.
    ''' </summary>
    Private _EventName As String = "New Event"
    Public Property EventName As String
        Get
            Return _EventName
        End Get
        Set(value As String)
            _EventName = value
            OnPropertyChanged("EventName")
        End Set
    End Property

    ''' <summary>
    ''' Defaults to the moment the view model is constructed.
    ''' </summary>
    Private _EventDate As Date = Now
    Public Property EventDate As Date
        Get
            Return _EventDate
        End Get
        Set(value As Date)
            _EventDate = value
            OnPropertyChanged("EventDate")
        End Set
    End Property

    Private _MinDate As Date = Now.AddDays(-1)
    Public Property MinDate As Date
        Get
            Return _MinDate
        End Get
        Set(value As Date)
            _MinDate = value
            OnPropertyChanged("MinDate")
        End Set
    End Property

    ''' <summary>
    ''' Starting at 0 keeps DoMakeNewEvent disabled until the constructor copies XMLNoWebLics. If
    ''' that copy throws, the value stays 0.
    ''' </summary>
    Private _NoWebLicences As Integer = 0
    Public Property NoWebLicences As Integer
        Get
            Return _NoWebLicences
        End Get
        Set(value As Integer)
            _NoWebLicences = value
            OnPropertyChanged("NoWebLicences")
        End Set
    End Property

#End Region

#Region "Methods"

    Public Sub CreateEvent()
        'create the event, close the form and asign the event back to MyParent
        Dim objEvnt As New obroLor.wsDPS.MyDPSWebserviceClient
        ' -1 means no event id was received. Any result that is not above 0 is treated as failure
        ' below.
        Dim iEventnumber As Integer = -1
        Dim objNewEvent As New obroLor.wsDPS.EventObject
        ' The date is sent twice, once as a Ticks Long and once as the Date itself.
        objNewEvent.EventDateLong = Me.EventDate.Ticks
        objNewEvent.EventDate = Me.EventDate
        objNewEvent.EventGUID = System.Guid.NewGuid.ToString
        ' -1 marks an event the server has not yet numbered. On success it is replaced by the id
        ' that UpdateEvent returns.
        objNewEvent.EventID = -1
        objNewEvent.EventName = Me.EventName
        objNewEvent.MaxCheckpoints = 2
        ' The organiser is the first line of the licence info text.
        objNewEvent.EventOrganiser = GetFirstLine(Me.MyParent.Settings.Validator.LicenceInfo)
        objNewEvent.ShowOnWebsite = True
        objNewEvent.Region = "NL"
        objNewEvent.Description = ""
        Try
            ' Any exception from the call, including a connection failure, is mapped to -1 so that
            ' the failure branch reports it.
            iEventnumber = objEvnt.UpdateEvent(Me.MyParent.Settings.XMLKeyToken, objNewEvent)
        Catch ex As Exception
            iEventnumber = -1
        End Try

        If iEventnumber > 0 Then 'yes create event succeeded
            objNewEvent.EventID = iEventnumber
            ' The local licence count is decremented only when the server accepted the event.
            Me.MyParent.Settings.XMLNoWebLics -= 1
            Me.MyParent.Settings.XMLAllEvents.Add(objNewEvent)
            ' Count - 1 is the item just added, so the new event becomes the selected event.
            Me.MyParent.Settings.XMLSelectedEvent = Me.MyParent.Settings.XMLAllEvents(Me.MyParent.Settings.XMLAllEvents.Count - 1)
            Me.MyForm.CloseMe()
        Else
            MsgBox("Unable to save the new event, server error.")
        End If
        ' The client is closed while it is Opened and aborted otherwise. Errors from Close are swallowed so the
        ' outcome already reported stands.
        Try
            If (objEvnt.State = ServiceModel.CommunicationState.Opened) Then
                objEvnt.Close()
            Else
                objEvnt.Abort()
            End If
        Catch ex As Exception
            objEvnt.Abort()
        End Try

    End Sub

    ''' <summary>
    ''' Trims the input, turns CRLF into LF, splits on LF and returns the first piece. For example,
    ''' "Club A\r\nRoad 1" becomes "Club A", and a single-line input is returned trimmed.
    ''' </summary>
    Private Function GetFirstLine(sIn As String) As String

        Dim sOut As String = Replace(Trim(sIn), vbCrLf, vbLf)
        Dim UserInfo() As String = sOut.Split(New Char() {vbLf})
        Try
            sOut = UserInfo(0)
        Catch ex As Exception
            sOut = "Uknown"
        End Try

        Return sOut

    End Function

#End Region

#Region "Commands"
    Public Property DoMakeNewEvent As DoMakeNewEventCommand

    ''' <summary>
    ''' Called once from the constructor, before the command property is read by bindings.
    ''' </summary>
    Private Sub WireupCommands()

        DoMakeNewEvent = New DoMakeNewEventCommand(Me)

    End Sub

#End Region

#Region "Constructors"
    Public Sub New(DF As vmMainWindow)
        MyParent = DF

        WireupCommands()
        Try
            ' On failure NoWebLicences stays 0, which leaves the make-event command disabled.
            Me.NoWebLicences = Me.MyParent.Settings.XMLNoWebLics
        Catch ex As Exception
            'nop
        End Try
        Try
            ' Prefills EventName with the last segment of the event folder, so "C:\Races\Spring
            ' Run" gives "Spring Run". On any error the "New Event" default remains.
            Me.EventName = New System.IO.DirectoryInfo(DF.Settings.EventFolder).Name
        Catch ex As Exception
            'nop
        End Try

    End Sub


#End Region

    'Command Classes
#If False Then ' Repeat of the fuller copy in vmAddNewXMLEvent.Commands.vb (with its CanExecute checks), which is the one built.
    Public Class DoMakeNewEventCommand
        Implements ICommand

        Public MyParent As vmAddNewXMLEvent

        Public Sub New(Parent As vmAddNewXMLEvent)
            MyParent = Parent

        End Sub

        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            'which object will be clicked 
            Return True

        End Function

        Public Sub Execute(parameter As Object) Implements ICommand.Execute
            'the action when an object is clicked

            MyParent.CreateEvent()

        End Sub
    End Class
#End If

End Class
