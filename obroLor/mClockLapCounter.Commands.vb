' Command objects for an mClockLapCounter. These check the clock's own flags rather than
' SendLockout: brightness is disabled while isWritingToDisplay is set, and reset and time of day
' are disabled while SettingsTime is set. Brightness is a single command that chooses the next
' level from the current Brightness value. Reset and time of day turn EnableTimeUpdate on before
' sending, then set SendLockout two seconds ahead, a value no command in this class reads. Delete
' removes the clock from its owner's ExternalClocks by name and saves the list.
Imports System.Windows
Imports SplittimeWisG4.LinkEnums

Partial Public Class mClockLapCounter
    Inherits mClockObject

    Public Class DoSetBrightnessCommand
        Inherits mBaseCommand

        Public Property MyData As mClockLapCounter

        Public Sub New(ByVal sVM As mClockLapCounter)
            MyData = sVM
        End Sub

        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            Return Not MyData.isWritingToDisplay
        End Function

        Public Overrides Sub Execute(ByVal parameter As Object)
            ' Steps through levels from the current Brightness percentage: 100 sends 1, 75 sends
            ' 4, 50 sends 3 and 25 sends 2. Any other value, including one between these, also
            ' sends 4, the same as 75.
            Select Case MyData.Brightness
                Case 100
                    MyData.SetBrightness(1)
                Case 75
                    MyData.SetBrightness(4)
                Case 50
                    MyData.SetBrightness(3)
                Case 25
                    MyData.SetBrightness(2)
                Case Else
                    MyData.SetBrightness(4)
            End Select
        End Sub
    End Class
    Public Class DoSetMessageCommand : Inherits mBaseCommand
        Public Property MyData As mClockLapCounter

        Public Sub New(ByVal sVM As mClockLapCounter)
            MyData = sVM
        End Sub

        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            Return True
        End Function

        Public Overrides Sub Execute(ByVal parameter As Object)
            MyData.SetMessage()
        End Sub
    End Class
    Public Class DoDeleteCommand
        Inherits mBaseCommand

        Public Property MyData As mClockLapCounter

        Public Sub New(ByVal sVM As mClockLapCounter)
            MyData = sVM
        End Sub

        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            Return True
        End Function

        Public Overrides Sub Execute(ByVal parameter As Object)
            ' Same index lookup as the other clock types: i ends at the position of the first
            ' clock whose ClockName matches. Example: with clocks A and B, deleting B leaves i =
            ' 1.
            Dim i As Integer
            Dim bFound As Boolean

            For Each c As mClockObject In MyData.MyData.ExternalClocks
                If c.ClockName = MyData.ClockName Then
                    bFound = True
                    Exit For
                End If
                i += 1
            Next
            If bFound Then
                ' The area is collapsed only when the last remaining clock is being removed, and
                ' the check runs before RemoveAt.
                If MyData.MyData.ExternalClocks.Count = 1 Then
                    MyData.MyData.ExternalClocksVisibility = Visibility.Collapsed
                End If
                MyData.MyData.ExternalClocks.RemoveAt(i)
                MyData.MyData.SaveExternalClocks()
            End If
        End Sub
    End Class
    Public Class DoResetCommand : Inherits mBaseCommand
        Public Property MyData As mClockLapCounter
        Public Sub New(ByVal sVM As mClockLapCounter)
            MyData = sVM
        End Sub

        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            Return Not MyData.SettingsTime
        End Function

        Public Overrides Sub Execute(ByVal parameter As Object)
            ' EnableTimeUpdate is set before ResetClock runs, so the reset already sees time
            ' updates switched on. DoTODCommand sets it the same way before SetToTOD.
            MyData.EnableTimeUpdate = True
            MyData.ResetClock()
            MyData.SendLockout = Now.AddSeconds(2)
        End Sub
    End Class
    Public Class DoTODCommand : Inherits mBaseCommand
        Public Property MyData As mClockLapCounter
        Public Sub New(ByVal sVM As mClockLapCounter)
            MyData = sVM
        End Sub

        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            Return Not MyData.SettingsTime
        End Function

        Public Overrides Sub Execute(ByVal parameter As Object)
            MyData.EnableTimeUpdate = True
            MyData.SetToTOD()
            MyData.SendLockout = Now.AddSeconds(2)
        End Sub
    End Class
End Class
