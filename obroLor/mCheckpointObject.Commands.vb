' Delete command for a checkpoint. It is always enabled, and running it calls DoRemove on the
' mCheckpointObject given to its constructor.
Imports SplittimeWisG4.LinkEnums
Imports System.Windows

Partial Public Class mCheckpointObject
    Inherits mBase

    Public Class DoDeleteCommand : Inherits mBaseCommand

        Public Property MyData As mCheckpointObject
        Public Sub New(ByVal sVM As mCheckpointObject)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            Return True
        End Function
        Public Overrides Sub Execute(ByVal parameter As Object)
            MyData.DoRemove()
        End Sub
    End Class
End Class
