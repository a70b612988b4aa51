' Command objects for an mClockMicroTab. Set time, reset and time of day are enabled only while
' SettingsTime is false; each one sends through the clock's own method and then sets SendLockout
' two seconds ahead. Delete is always enabled and removes the clock from its owner's
' ExternalClocks by matching ClockName, then saves the list.
Imports System.Windows
Imports SplittimeWisG4.LinkEnums


Partial Public Class mClockMicroTab
    Inherits mClockObject
    Public Class DoSetTimeCommand
        Inherits mBaseCommand

        Public Property MyData As mClockMicroTab

        Public Sub New(ByVal sVM As mClockMicroTab)
            MyData = sVM
        End Sub

        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            Return Not MyData.SettingsTime
        End Function

        Public Overrides Sub Execute(ByVal parameter As Object)
            MyData.SetToTime()
            ' The lockout is set after the send, but CanExecute here checks SettingsTime, not
            ' SendLockout.
            MyData.SendLockout = Now.AddSeconds(2)
        End Sub
    End Class


    Public Class DoDeleteCommand
        Inherits mBaseCommand

        Public Property MyData As mClockMicroTab

        Public Sub New(ByVal sVM As mClockMicroTab)
            MyData = sVM
        End Sub

        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            Return True
        End Function

        Public Overrides Sub Execute(ByVal parameter As Object)
            Dim i As Integer
            Dim bFound As Boolean

            ' i ends at the index of the first clock with a matching ClockName; with no match,
            ' nothing below runs.
            For Each c As mClockObject In MyData.MyData.ExternalClocks
                If c.ClockName = MyData.ClockName Then
                    bFound = True
                    Exit For
                End If
                i += 1
            Next
            If bFound Then
                ' When this is the only clock left, the owner's external clocks area is collapsed
                ' before removal.
                If MyData.MyData.ExternalClocks.Count = 1 Then
                    MyData.MyData.ExternalClocksVisibility = Visibility.Collapsed
                End If
                MyData.MyData.ExternalClocks.RemoveAt(i)
                MyData.MyData.SaveExternalClocks()
            End If
        End Sub
    End Class
    Public Class DoResetCommand : Inherits mBaseCommand
        Public Property MyData As mClockMicroTab
        Public Sub New(ByVal sVM As mClockMicroTab)
            MyData = sVM
        End Sub

        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            Return Not MyData.SettingsTime
        End Function

        Public Overrides Sub Execute(ByVal parameter As Object)
            MyData.ResetClock()
            MyData.SendLockout = Now.AddSeconds(2)
        End Sub
    End Class
    Public Class DoTODCommand : Inherits mBaseCommand
        Public Property MyData As mClockMicroTab
        Public Sub New(ByVal sVM As mClockMicroTab)
            MyData = sVM
        End Sub

        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            Return Not MyData.SettingsTime
        End Function

        Public Overrides Sub Execute(ByVal parameter As Object)
            MyData.SetToTOD()
            MyData.SendLockout = Now.AddSeconds(2)
        End Sub
    End Class
End Class
