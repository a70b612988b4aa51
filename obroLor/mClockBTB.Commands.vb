' Command objects for an mClockBTB, each holding the clock it acts on. Most are gated by
' SendLockout: CanExecute is true only once the current time has passed it. The commands that send
' time (set time, reset, time of day) push it two seconds ahead after sending, so CanExecute stays
' false for that long afterwards. Brightness takes two steps: DoSetBrightnessCommand only swaps
' the two visibility properties to show the choice, and each numbered command sends one level from
' 1 to 4 and swaps them back. Delete removes the clock from its owner's ExternalClocks and saves
' that list.
Imports System.Windows
Imports SplittimeWisG4.LinkEnums

Partial Public Class mClockBTB
    Inherits mClockObject


    Public Class DoSetBrightnessCommand
        Inherits mBaseCommand

        ''' <summary>
        ''' The clock this command acts on. MyData.MyData, used by delete, is the object that owns
        ''' the ExternalClocks list.
        ''' </summary>
        Public Property MyData As mClockBTB

        Public Sub New(ByVal sVM As mClockBTB)
            MyData = sVM
        End Sub

        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            ' Compares with local Now using a strict less-than, so at the exact lockout instant
            ' the command is still disabled. Every lockout-gated command below repeats this check.
            If MyData.SendLockout < Now Then
                Return True
            End If
            Return False
        End Function

        Public Overrides Sub Execute(ByVal parameter As Object)
            ' Only reveals the brightness choice. Nothing is sent to the clock and SendLockout is
            ' left unchanged.
            MyData.BrightnessVisibility = Visibility.Visible
            MyData.BrightnessNotVisibility = Visibility.Collapsed

        End Sub
    End Class
    Public Class DoSetBrightnessCommand1
        Inherits mBaseCommand

        Public Property MyData As mClockBTB

        Public Sub New(ByVal sVM As mClockBTB)
            MyData = sVM
        End Sub

        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            If MyData.SendLockout < Now Then
                Return True
            End If
            Return False
        End Function

        Public Overrides Sub Execute(ByVal parameter As Object)
            ' Sends level 1, then hides the choice by reversing the two flags set by
            ' DoSetBrightnessCommand. Commands 2 to 4 differ only in the level they send. None of
            ' them sets SendLockout.
            MyData.SetBrightness(1)
            MyData.BrightnessVisibility = Visibility.Collapsed
            MyData.BrightnessNotVisibility = Visibility.Visible

        End Sub
    End Class
    Public Class DoSetBrightnessCommand2
        Inherits mBaseCommand

        Public Property MyData As mClockBTB

        Public Sub New(ByVal sVM As mClockBTB)
            MyData = sVM
        End Sub

        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            If MyData.SendLockout < Now Then
                Return True
            End If
            Return False
        End Function

        Public Overrides Sub Execute(ByVal parameter As Object)
            MyData.SetBrightness(2)
            MyData.BrightnessVisibility = Visibility.Collapsed
            MyData.BrightnessNotVisibility = Visibility.Visible

        End Sub
    End Class
    Public Class DoSetBrightnessCommand3
        Inherits mBaseCommand

        Public Property MyData As mClockBTB

        Public Sub New(ByVal sVM As mClockBTB)
            MyData = sVM
        End Sub

        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            If MyData.SendLockout < Now Then
                Return True
            End If
            Return False
        End Function

        Public Overrides Sub Execute(ByVal parameter As Object)
            MyData.SetBrightness(3)
            MyData.BrightnessVisibility = Visibility.Collapsed
            MyData.BrightnessNotVisibility = Visibility.Visible

        End Sub
    End Class
    Public Class DoSetBrightnessCommand4
        Inherits mBaseCommand

        Public Property MyData As mClockBTB

        Public Sub New(ByVal sVM As mClockBTB)
            MyData = sVM
        End Sub

        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            If MyData.SendLockout < Now Then
                Return True
            End If
            Return False
        End Function

        Public Overrides Sub Execute(ByVal parameter As Object)
            MyData.SetBrightness(4)
            MyData.BrightnessVisibility = Visibility.Collapsed
            MyData.BrightnessNotVisibility = Visibility.Visible

        End Sub
    End Class
    Public Class DoSetTimeCommand
        Inherits mBaseCommand

        Public Property MyData As mClockBTB

        Public Sub New(ByVal sVM As mClockBTB)
            MyData = sVM
        End Sub

        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            If MyData.SendLockout < Now Then
                Return True
            End If
            Return False
        End Function

        Public Overrides Sub Execute(ByVal parameter As Object)
            MyData.SetToTime()
            ' The lockout is set after SetToTime returns. Example: a send finishing at 10:00:00
            ' keeps every lockout-gated command disabled until just after 10:00:02.
            MyData.SendLockout = Now.AddSeconds(2)
        End Sub
    End Class


    Public Class DoDeleteCommand
        Inherits mBaseCommand

        Public Property MyData As mClockBTB

        Public Sub New(ByVal sVM As mClockBTB)
            MyData = sVM
        End Sub

        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            Return True
        End Function

        Public Overrides Sub Execute(ByVal parameter As Object)
            ' i is incremented only after a non-matching item, and Exit For leaves before that
            ' step, so on a match i holds that item's index. Example: with clocks A, B and C,
            ' deleting B stops with i = 1.
            Dim i As Integer
            Dim bFound As Boolean

            For Each c As mClockObject In MyData.MyData.ExternalClocks
                ' Matches on ClockName, so if two clocks share a name, the first one in the list
                ' is removed.
                If c.ClockName = MyData.ClockName Then
                    bFound = True
                    Exit For
                End If
                i += 1
            Next
            ' If no clock name matches, nothing is removed, collapsed or saved.
            If bFound Then
                ' This is checked before RemoveAt. A count of 1 means the list is about to become
                ' empty, so the external clocks area is collapsed first.
                If MyData.MyData.ExternalClocks.Count = 1 Then
                    MyData.MyData.ExternalClocksVisibility = Visibility.Collapsed
                End If
                MyData.MyData.ExternalClocks.RemoveAt(i)
                ' Saves the shortened list through the owner so the removal is persisted.
                MyData.MyData.SaveExternalClocks()
            End If
        End Sub
    End Class
    Public Class DoResetCommand : Inherits mBaseCommand
        Public Property MyData As mClockBTB
        Public Sub New(ByVal sVM As mClockBTB)
            MyData = sVM
        End Sub

        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            If MyData.SendLockout < Now Then
                Return True
            End If
            Return False
        End Function

        Public Overrides Sub Execute(ByVal parameter As Object)
            ' Uses the same two-second lockout as DoSetTimeCommand; DoTODCommand below does the
            ' same after SetToTOD.
            MyData.ResetClock()
            MyData.SendLockout = Now.AddSeconds(2)
        End Sub
    End Class
    Public Class DoTODCommand : Inherits mBaseCommand
        Public Property MyData As mClockBTB
        Public Sub New(ByVal sVM As mClockBTB)
            MyData = sVM
        End Sub

        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            If MyData.SendLockout < Now Then
                Return True
            End If
            Return False
        End Function

        Public Overrides Sub Execute(ByVal parameter As Object)
            MyData.SetToTOD()
            MyData.SendLockout = Now.AddSeconds(2)
        End Sub
    End Class
End Class
