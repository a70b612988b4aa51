' Partial view-model offering one command per reader type: Lite, Elite, Octal and Remote. Each Set
' method passes its type to SetNewReader on the parent form's data. The constructor stores the
' form before creating the commands, each built with this instance, because the Set methods
' dereference MyParent.
Imports System.Reflection.BindingFlags
Imports System.Reflection.MethodInfo

Partial Public Class mNewiPicoSelectType
    Inherits mNewiPicoBase
    Dim MyParent As frmNewiPicoForm
    Sub SetLite()
        MyParent.MyData.SetNewReader(ReaderTypes.Lite)
    End Sub
    Sub SetElite()
        MyParent.MyData.SetNewReader(ReaderTypes.Elite)
    End Sub
    Sub SetOctal()
        MyParent.MyData.SetNewReader(ReaderTypes.Octal)
    End Sub
    Sub SetRemote()
        MyParent.MyData.SetNewReader(ReaderTypes.Remote)
    End Sub

    Property DoSetLite As DoSetLiteCommand
    Property DoSetElite As DoSetEliteCommand
    Property DoSetOctal As DoSetOctalCommand
    Property DoSetRemote As DoSetRemoteCommand
    Private Sub WireUpCommands()
        DoSetLite = New DoSetLiteCommand(Me)
        DoSetElite = New DoSetEliteCommand(Me)
        DoSetOctal = New DoSetOctalCommand(Me)
        DoSetRemote = New DoSetRemoteCommand(Me)
    End Sub
    Public Sub New(ByVal sLogPath As String, ByVal DF As vmMainWindow, TheForm As frmNewiPicoForm)
        MyBase.New(sLogPath, DF)
        MyParent = TheForm
        WireUpCommands()
    End Sub
End Class
