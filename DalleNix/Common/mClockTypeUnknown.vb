' Adds nothing to mBase except a ToString that returns its fixed class name.
Namespace Common
Public Class mClockTypeUnknown
    Inherits Common.mBase

    Public Overrides Function ToString() As String
        Return "mClockTypeUnknown"
    End Function
End Class
End Namespace
