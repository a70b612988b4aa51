' Builds the byte messages for a networked clock display, sending either the running time or a
' pending brightness message. SetBrightness picks a brightness message, raises a one-shot flag and
' asks the main window data to update the external clock. TCPMessage returns that message once and
' clears the flag, so the next read goes back to time messages.
Partial Public Class mClockBTB
    Inherits mClockObject
    Public ReadOnly Property TCPMessage() As Byte()
        Get
            If bSetBrightness = False Then
                ' A stopped clock sends the fixed header HD000000. A running one sends HM followed
                ' by Make2 of the hours, minutes and seconds elapsed since ClockStartTime.
                ' TimeSpan.Hours drops whole days.
                Dim ts As TimeSpan = Now - ClockStartTime
                Dim Temp(1) As Byte
                Dim Temp2(1) As Byte
                Temp(0) = &H4
                Temp2(0) = &H1
                Dim HeaderMessage() As Byte
                If isRunning = False Then HeaderMessage = Text.Encoding.ASCII.GetBytes("HD000000")
                If isRunning Then
                    HeaderMessage = Text.Encoding.ASCII.GetBytes("HM" & Make2(ts.Hours) & Make2(ts.Minutes) & Make2(ts.Seconds))
                End If
                ' The message is the header length plus two bytes: the leading byte at index 0,
                ' the header from index 1 and the trailing byte last. For the 8-byte stopped
                ' header that is 10 bytes, indexes 0 to 9, and the second, zero byte of Temp is
                ' overwritten by the header.
                Dim Message(HeaderMessage.Length + 1) As Byte
                Temp.CopyTo(Message, 0)
                HeaderMessage.CopyTo(Message, 1)
                Message(Message.Length - 1) = Temp2(0)
                Return Message
            Else
                bSetBrightness = False
                Return BrightnessMessage
            End If
        End Get
    End Property


    Public Overrides Sub UpdateTimeToClock()
        MyData.UpdateTimeToExternalClock(Me)
    End Sub

    Public Overrides Sub SetBrightness(Brightness As Integer)
        ' Levels 4, 3 and 2 each have their own message; 1 and any other value, including 0 or
        ' anything above 4, use the last one.
        Select Case Brightness
            Case 4
                BrightnessMessage = {72, 66, 52, 4}
            Case 3
                BrightnessMessage = {72, 66, 51, 4}
            Case 2
                BrightnessMessage = {72, 66, 50, 4}
            Case Else
                BrightnessMessage = {72, 66, 49, 4}
        End Select

        bSetBrightness = True
        UpdateTimeToClock()
        ' Asks WPF to re-evaluate CanExecute on the bound commands.
        Windows.Input.CommandManager.InvalidateRequerySuggested()
    End Sub

    Public Property DoDelete As DoDeleteCommand
    Public Property DoReset As DoResetCommand
    Public Property DoTOD As DoTODCommand
    Public Property DoSetTime As DoSetTimeCommand
    Public Property DoSetBrightness As DoSetBrightnessCommand
    Public Property DoSetBrightness1 As DoSetBrightnessCommand1
    Public Property DoSetBrightness2 As DoSetBrightnessCommand2
    Public Property DoSetBrightness3 As DoSetBrightnessCommand3
    Public Property DoSetBrightness4 As DoSetBrightnessCommand4
    Public Overrides Sub WireUpCommands()
        DoDelete = New DoDeleteCommand(Me)
        DoReset = New DoResetCommand(Me)
        DoTOD = New DoTODCommand(Me)
        DoSetTime = New DoSetTimeCommand(Me)
        DoSetBrightness = New DoSetBrightnessCommand(Me)
        DoSetBrightness1 = New DoSetBrightnessCommand1(Me)
        DoSetBrightness2 = New DoSetBrightnessCommand2(Me)
        DoSetBrightness3 = New DoSetBrightnessCommand3(Me)
        DoSetBrightness4 = New DoSetBrightnessCommand4(Me)
    End Sub

    Public Sub New(Name As String, IPAddr As String, IPPort As Integer, DF As vmMainWindow)
        MyBase.New(Name, IPAddr, IPPort, DF)
    End Sub

End Class
