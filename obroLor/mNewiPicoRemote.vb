''' <summary>
''' Configures the base reader as a Remote reader with an empty Name, set only after the base
''' constructor has run.
''' </summary>
Public Class mNewiPicoRemote
    Inherits mNewiPicoBase

    Public Sub New(sLogPath As String, DF As vmMainWindow)
        MyBase.New(sLogPath, DF)
        Name = ""
        ReaderType = ReaderTypes.Remote
    End Sub

End Class
