Imports Valvorix.DispBoard.Manager
Imports DalleNix
Imports DalleNix.commands_data
Imports DalleNix.Events

Partial Public Class vmNewiPicoForm
    Inherits mBase

#Region "commands"

    ''' <summary>
    ''' Wraps the form's SaveReader call; the command holds the form view model and reads its
    ''' current reader each time CanExecute is asked, so enablement follows whatever reader is
    ''' loaded at that moment.
    ''' </summary>
    Public Class DoSaveiPicoCommand
        Inherits mBaseCommand
        Public Property MyData() As vmNewiPicoForm
        Public Sub New(sVM As vmNewiPicoForm)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            ' Saving needs a reader object loaded into the form.
            If MyData.pelviRiaReader IsNot Nothing Then
                Return True
            Else
                Return False
            End If
        End Function
        Public Overrides Sub Execute(parameter As Object)
            MyData.SaveReader()
        End Sub
    End Class

    ''' <summary>
    ''' Deletion is enabled only when a reader is present and its ReaderType is anything other than
    ''' Unknown.
    ''' </summary>
    Public Class DoDeleteiPicoCommand
        Inherits mBaseCommand
        Public Property MyData() As vmNewiPicoForm
        Public Sub New(sVM As vmNewiPicoForm)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            ' Testing for Nothing first matters, because the inner branch reads ReaderType and
            ' would otherwise fail on a missing reader.
            If MyData.pelviRiaReader IsNot Nothing Then
                ' A reader of type Unknown cannot be deleted, so this stays disabled for it.
                If MyData.pelviRiaReader.ReaderType = ReaderTypes.Unknown Then
                    Return False
                Else
                    Return True
                End If
            Else
                Return False
            End If
        End Function
        Public Overrides Sub Execute(parameter As Object)
            ' DeleteReader runs without re-checking these conditions, so a direct call to Execute
            ' bypasses the CanExecute gate.
            MyData.DeleteReader()
        End Sub
    End Class

#End Region

End Class
