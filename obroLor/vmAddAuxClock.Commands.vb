' Navigation commands for the add-clock wizard. Next and Previous call SetState with 1 and -1, and
' Finish calls AddClock. Each CanExecute reads the wizard's current WizardState, ShowLapCounter
' and field values, so the buttons follow the wizard's state as those properties change. Finish is
' gated on DisplayName and IPaddress alone and does not look at the step.
Partial Public Class vmAddAuxClock
    Inherits mBase


    Public Class DoNextCommand
        Inherits mBaseCommand
        Public Property MyData As vmAddAuxClock
        Public Sub New(ByVal sVM As vmAddAuxClock)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            ' Each step has its own gate. Step 0 needs a DisplayType other than NoneSelected, and
            ' step 1 a SelectedManufacturer other than NoneSelected. Step 2 needs both DisplayName and
            ' IPaddress. Any other state disables Next.
            Select Case MyData.WizardState
                Case 0
                    If MyData.DisplayType <> enumDisplayType.NoneSelected Then
                        Return True
                    Else
                        Return False
                    End If
                Case 1
                    If MyData.SelectedManufacturer <> enumManufacturer.NoneSelected Then
                        Return True
                    Else
                        Return False
                    End If
                Case 2
                    ' And, unlike AndAlso, evaluates both sides. For example, DisplayName "Clock1"
                    ' with an empty IPaddress gives False, and a Nothing value compares equal to
                    ' "".
                    If MyData.DisplayName <> "" And MyData.IPaddress <> "" Then
                        Return True
                    Else
                        Return False
                    End If
                Case Else
                    Return False
            End Select


        End Function
        Public Overrides Sub Execute(parameter As Object)
            MyData.SetState(1)
        End Sub
    End Class

    Public Class DoPreviousCommand
        Inherits mBaseCommand
        Public Property MyData As vmAddAuxClock
        Public Sub New(ByVal sVM As vmAddAuxClock)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            ' With ShowLapCounter True, back is allowed from state 1 upward. With it False, back
            ' is allowed only from state 2 upward. For example, WizardState 1 with ShowLapCounter
            ' False matches neither branch and returns False.
            If (MyData.WizardState > 0 And MyData.ShowLapCounter = True) Then
                Return True
            ElseIf (MyData.WizardState > 1 And MyData.ShowLapCounter = False) Then
                Return True
            End If
            Return False
        End Function
        Public Overrides Sub Execute(parameter As Object)
            MyData.SetState(-1)
        End Sub
    End Class

    Public Class DoFinishCommand
        Inherits mBaseCommand
        Public Property MyData As vmAddAuxClock
        Public Sub New(ByVal sVM As vmAddAuxClock)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            ' WizardState is not checked, so Finish is enabled at any step once both fields are
            ' non-empty.
            If MyData.DisplayName <> "" And MyData.IPaddress <> "" Then
                Return True
            Else
                Return False
            End If

        End Function
        Public Overrides Sub Execute(parameter As Object)
            MyData.AddClock()
        End Sub
    End Class
End Class
