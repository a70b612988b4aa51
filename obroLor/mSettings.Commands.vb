' Gives the settings view model its commands, one nested class per action, for uploading a logo,
' opening remote management, managing remote readers, checkpoints and events through the DPS web
' service, SMS testing and messages, web events, licence validation and picking a base folder.
' Each command is built with the owning mSettings instance, kept in MyData, and reads that
' instance's flags in CanExecute to decide whether it is enabled. Most Execute methods only
' forward to a method on mSettings or on its own MyData. The XML reader and save commands call the
' web service themselves and report the outcome in a message box.
Imports System.Windows
Imports System.Xml.Serialization
Imports Newtonsoft.Json


Imports DalleNix
Imports DalleNix.Checkpoints
Imports DalleNix.commands_data
Imports DalleNix.Connector
Imports DalleNix.Database
Imports DalleNix.Download
Imports DalleNix.Events
Imports DalleNix.Licencing

Partial Public Class mSettings
    Inherits mBase

#Region "XML Reader commands"

    Public Class DoUploadLogoCommand
        Inherits mBaseCommand
        Public Property MyData() As mSettings
        Public Sub New(sVM As mSettings)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return True
        End Function
        Public Overrides Sub Execute(parameter As Object)
            MyData.UploadLogo()
        End Sub
    End Class

    Public Class DoOpenRemoteManCommand
        Inherits mBaseCommand
        Public Property MyData() As mSettings
        Public Sub New(sVM As mSettings)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return True
        End Function
        Public Overrides Sub Execute(parameter As Object)
            ' Forwards through the settings model to its own MyData object, which owns the remote
            ' manager action.
            MyData.MyData.DoOpenRemoteMan()
        End Sub
    End Class

    Public Class DoXMLCreateReaderCommand
        Inherits mBaseCommand
        Public Property MyData() As mSettings
        Public Sub New(sVM As mSettings)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            ' Web-service commands need the XML feature switched on and a non-empty key token,
            ' because that token is passed to every service call.
            If (MyData.XMLEnable And MyData.XMLKeyToken <> "") Then
                Return True
            Else
                Return False
            End If
        End Function
        Public Overrides Sub Execute(parameter As Object)
            ' InputBox returns an empty string when the user cancels, so each prompt treats "" as
            ' an abort and nothing is saved.
            Dim _readername As String = InputBox("Please enter a name for this reader:", "New reader name")
            If _readername = "" Then
                Return
            End If
            Dim _readerType As String = InputBox("Please enter the type of reader:" & vbNewLine & "This can be ""Elite"", ""Octal"" or ""Lite"".", "New reader type", "Elite")
            If _readerType = "" Then
                Return
            End If

            Dim _validReader As Boolean = False
            ' Matching is case-insensitive, but the text is stored exactly as typed, so "ELITE"
            ' passes this check and is sent as "ELITE".
            Select Case _readerType.ToLower()
                Case "elite"
                    _validReader = True
                Case "lite"
                    _validReader = True
                Case "octal"
                    _validReader = True
            End Select
            ' Any other type ends the command without a message to the user.
            If Not _validReader Then
                Return
            End If

            Dim _ipadd As String = InputBox("Please enter the ip address of the reader:", "New reader ip address")
            If _ipadd = "" Then
                Return
            End If

            ' The service takes an array of readers, so the single new reader is wrapped in a
            ' one-item list.
            Dim _readerList As New List(Of wsDPS.pelviRiaReaderObject)
            Dim _newReaderObj As New wsDPS.pelviRiaReaderObject
            _newReaderObj.ReaderIP = _ipadd
            _newReaderObj.ReaderName = _readername
            _newReaderObj.ReaderType = _readerType
            _readerList.Add(_newReaderObj)

            Try
                Dim _client As New wsDPS.MyDPSWebserviceClient
                Try
                    ' The reader is added to the local XMLReaders list only after the server
                    ' reports success, and LoadXMLConfig runs after that.
                    If _client.RemoteServices_SaveReaders(MyData.XMLKeyToken, _readerList.ToArray) Then
                        MyData.XMLReaders.Add(New mXMLReaderObject(_newReaderObj, MyData))
                        MyData.LoadXMLConfig()
                    Else
                        MsgBox("Unable to save new reader.")
                    End If
                Catch
                    ' Abort drops the channel before the exception is rethrown to the outer
                    ' handler, which shows its message.
                    _client.Abort()
                    Throw
                End Try
                Try
                    ' A channel is closed normally only when it is Opened; in any other state it
                    ' is aborted. Errors during this cleanup are ignored so they cannot hide the
                    ' result already reported.
                    If _client.State = ServiceModel.CommunicationState.Opened Then _client.Close() Else _client.Abort()
                Catch ex As Exception
                End Try
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End Sub
    End Class

    Public Class DoXMLAddCheckpointCommand
        Inherits mBaseCommand
        Public Property MyData() As mSettings
        Public Sub New(sVM As mSettings)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            ' This check comes first because VB's And evaluates every operand, so the condition
            ' below would read MaxCheckpoints on a Nothing event.
            If MyData.XMLSelectedEvent Is Nothing Then Return False
            If MyData.XMLNoWebLics > 0 And MyData.XMLEnable And MyData.XMLKeyToken <> "" And MyData.XMLSelectedEvent.MaxCheckpoints <= MyData.XMLConfig.Count Then
                Return True
            Else
                Return False
            End If
        End Function
        Public Overrides Sub Execute(parameter As Object)
            ' Everything about the new station is handled by DoAddStationToEvent on the settings
            ' model.
            MyData.DoAddStationToEvent()
        End Sub
    End Class
    Public Class DoXMLAddNewEventCommand
        Inherits mBaseCommand
        Public Property MyData() As mSettings
        Public Sub New(sVM As mSettings)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            If MyData.XMLNoWebLics > 0 And MyData.XMLEnable And MyData.XMLKeyToken <> "" Then
                Return True
            Else
                Return False
            End If
        End Function
        Public Overrides Sub Execute(parameter As Object)
            ' Opens a non-modal form that is given the settings model's MyData object; Execute
            ' returns at once and does not wait for the form to close.
            Dim _newE As New frmAddNewXMLEvent
            _newE.InitStuff(MyData.MyData)
            _newE.Show()
        End Sub
    End Class
    Public Class DoXMLSaveEventCommand
        Inherits mBaseCommand
        Public Property MyData() As mSettings
        Public Sub New(sVM As mSettings)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            If MyData.XMLSelectedEvent Is Nothing Then Return False
            If MyData.XMLEnable And MyData.XMLKeyToken <> "" Then
                Return True
            Else
                Return False
            End If
        End Function
        Public Overrides Sub Execute(parameter As Object)
            Try
                Dim _client As New wsDPS.MyDPSWebserviceClient

                Dim _dte As DateTime = Now()



                ' The payload is every configured checkpoint as-is, plus each station that is
                ' still Visible with its Checkpoints blanked and its event -1, so a station taken
                ' out of the config (Remove, Clear event) no longer belongs to this event.
                Dim _validStations As New List(Of wsDPS.RemoteStationObject)
                ' The configured checkpoints are sent exactly as ToDPSObject builds them.
                For Each _st In MyData.XMLConfig
                    _validStations.Add(_st.ToDPSObject)
                Next
                For Each _st In MyData.XMLStations
                    If _st.StationVisibility = System.Windows.Visibility.Visible Then
                        Dim _newSt As wsDPS.RemoteStationObject = _st.ToDPSObject
                        _newSt.Checkpoints = ""
                        ' Stations that are still visible are sent too. Their Checkpoints text is
                        ' blanked and their event ID is set to -1, which detaches them from the
                        ' event on the server.
                        _newSt.StationEventID = -1
                        _validStations.Add(_newSt)
                    End If
                Next
                Try
                    ' A False result means the server refused the save. An exception means the
                    ' call itself failed. Each case gets its own message.
                    If _client.RemoteServices_SaveRemoteStations(MyData.XMLKeyToken, _validStations.ToArray) Then
                        MsgBox("Remote config was saved.")
                    Else
                        MsgBox("Unable to save remote config, server error.")
                    End If
                Catch ex As Exception
                    MsgBox("Unable to save remote config:" & vbNewLine & ex.Message)
                Finally
                    Try
                        If _client.State = ServiceModel.CommunicationState.Opened Then
                            _client.Close()
                        Else
                            _client.Abort()
                        End If
                    Catch ex As Exception
                    End Try
                End Try
            Catch ex As Exception
                ' Catches failures outside the service call, such as an error while constructing
                ' the client or building the payload.
                MsgBox("outer exception: Unable to save remote config:" & vbNewLine & ex.Message)
            End Try
        End Sub
    End Class

    Public Class DoXMLClearEventCommand
        Inherits mBaseCommand
        Public Property MyData() As mSettings
        Public Sub New(sVM As mSettings)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            If MyData.XMLSelectedEvent Is Nothing Then Return False
            If MyData.XMLEnable And MyData.XMLKeyToken <> "" Then
                Return True
            Else
                Return False
            End If
        End Function
        Public Overrides Sub Execute(parameter As Object)
            ' Clearing changes only local state. The config is emptied and every station is made
            ' visible again, so the next save sends each of them with event -1. The server is not
            ' contacted until DoXMLSaveEventCommand runs.
            MyData.XMLConfig.Clear()
            For Each st In MyData.XMLStations
                st.StationVisibility = Visibility.Visible
            Next
            MyData.RunXMLQuery()
        End Sub
    End Class
    Public Class DoXMLLoadEventCommand
        Inherits mBaseCommand
        Public Property MyData() As mSettings
        Public Sub New(sVM As mSettings)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            If MyData.XMLSelectedEvent Is Nothing Then Return False
            If MyData.XMLEnable And MyData.XMLKeyToken <> "" Then
                Return True
            Else
                Return False
            End If
        End Function
        Public Overrides Sub Execute(parameter As Object)
            ' Reloads the remote config from LoadXMLConfig, replacing any local edits that have
            ' not been saved.
            MyData.LoadXMLConfig()
        End Sub
    End Class


#End Region

#Region "sms commands"

    Public Class DoSendTestSMSCommand
        Inherits mBaseCommand
        Public Property MyData() As mSettings
        Public Sub New(sVM As mSettings)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            If MyData.SMSEnable Then
                ' When split-time SMS is in use, the test is allowed only while its server is
                ' marked as up. When split-time SMS is off, SMSEnable is the only condition.
                If MyData.useSplitTimeSMS And MyData.SMSSplitTimeServerUp = True Then
                    Return True
                ElseIf MyData.useSplitTimeSMS = False Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End Function
        Public Overrides Sub Execute(parameter As Object)
            ' The prompt is pre-filled with the last number used for a test. That number is
            ' replaced only when the user enters something, because cancelling returns "" and
            ' exits first.
            Dim _number As String = InputBox("Enter the phone numer to send the SMS to:" + vbNewLine + "Format should be +316123456789 or 06123456789", "Testing SMS Services", MyData.SMSTestNumber)
            If _number = "" Then Exit Sub
            MyData.SMSTestNumber = _number
            ' The SMS is queued through the data service, which also starts its sending thread.
            ' Execute does not wait for delivery.
            MyData.MyData.DataService.AddSMSAndStartThread("Test SMS, SMS seems to be working.", _number)
        End Sub
    End Class

    Public Class DoSaveMessageCommand
        Inherits mBaseCommand
        Public Property MyData() As mSettings
        Public Sub New(sVM As mSettings)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            If MyData.SelectedMessage Is Nothing Then
                Return False
            Else
                Return True
            End If
        End Function
        Public Overrides Sub Execute(parameter As Object)
            MyData.SaveEditMessage()
        End Sub
    End Class
    Public Class DoInsertMacroCommand
        Inherits mBaseCommand
        Public Property MyData() As mSettings
        Public Sub New(sVM As mSettings)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return True
        End Function
        Public Overrides Sub Execute(parameter As Object)
            ' TryCast yields Nothing for a parameter that is not a string, and VB's Trim turns
            ' Nothing into "". InsertMacro therefore always receives a string.
            Dim _text As String = Trim(TryCast(parameter, String))
            MyData.InsertMacro(_text)
        End Sub
    End Class

    Public Class DoNewWebEventCommand
        Inherits mBaseCommand
        Public Property MyData() As mSettings
        Public Sub New(sVM As mSettings)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            ' Needs the web-service-up flag and at least one web licence.
            If MyData.FLAG_WS_IS_UP And MyData.WSNoWebLics > 0 Then
                Return True
            Else
                Return False
            End If
        End Function
        Public Overrides Sub Execute(parameter As Object)
            MyData.CreateNewWebEvent()
        End Sub
    End Class

#End Region

#Region "Licencing commands"

    Public Class DoValidateCommand
        Inherits mBaseCommand
        Public Property MyData() As mSettings
        Public Sub New(sVM As mSettings)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return True
        End Function
        Public Overrides Sub Execute(parameter As Object)
            ' The current licence and lap-counter option are copied onto the validator before
            ' validation starts, so it checks the values now shown in settings rather than older
            ' ones.
            MyData.Validator.Licence = MyData.Licence
            MyData.Validator.OptionLapCounter = MyData.OptionLapCounter
            MyData.Validator.StartValidation()
        End Sub
    End Class

#End Region

#Region "base folder"
    Public Class DoSelectBaseFolderCommand
        Inherits mBaseCommand
        Public Property MyData() As mSettings
        Public Sub New(sVM As mSettings)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return True
        End Function
        Public Overrides Sub Execute(parameter As Object)
            MyData.SelectBaseFolderExecute()
        End Sub
    End Class
#End Region

End Class
