' Four always-enabled commands for mNewiPicoSelectType. Each one calls exactly one of SetRemote,
' SetLite, SetElite or SetOctal on the object given to its constructor and does nothing else.
Imports System.Windows
Imports Microsoft.VisualBasic.Logging

Partial Public Class mNewiPicoSelectType
    Inherits mNewiPicoBase


    Public Class DoSetRemoteCommand : Inherits mBaseCommand
        ''' <summary>
        ''' Assigned in the constructor; the command keeps no other state.
        ''' </summary>
        Public Property MyData As mNewiPicoSelectType

        Public Sub New(ByVal sVM As mNewiPicoSelectType)
            MyData = sVM
        End Sub



        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' The parameter is ignored here and in the three commands below, so only the class chosen
        ''' decides which method runs.
        ''' </summary>
        Public Overrides Sub Execute(ByVal parameter As Object)
            MyData.SetRemote()
        End Sub
    End Class
    Public Class DoSetLiteCommand : Inherits mBaseCommand
        Public Property MyData As mNewiPicoSelectType

        Public Sub New(ByVal sVM As mNewiPicoSelectType)
            MyData = sVM
        End Sub



        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            Return True
        End Function

        Public Overrides Sub Execute(ByVal parameter As Object)
            MyData.SetLite()
        End Sub
    End Class
    Public Class DoSetEliteCommand : Inherits mBaseCommand
        Public Property MyData As mNewiPicoSelectType

        Public Sub New(ByVal sVM As mNewiPicoSelectType)
            MyData = sVM
        End Sub



        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            Return True
        End Function

        Public Overrides Sub Execute(ByVal parameter As Object)
            MyData.SetElite()
        End Sub
    End Class
    Public Class DoSetOctalCommand : Inherits mBaseCommand
        Public Property MyData As mNewiPicoSelectType

        Public Sub New(ByVal sVM As mNewiPicoSelectType)
            MyData = sVM
        End Sub



        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            Return True
        End Function

        Public Overrides Sub Execute(ByVal parameter As Object)
            MyData.SetOctal()
        End Sub
    End Class
End Class
