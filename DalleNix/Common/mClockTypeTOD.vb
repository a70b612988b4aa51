' Has no state of its own; its ToString returns the fixed label "TimeOfDay".
Namespace Common
Public Class mClockTypeTOD
    Inherits Common.mBase

#Region "Constructors"

#End Region

    Public Overrides Function ToString() As String
        Return "TimeOfDay"
    End Function
End Class
End Namespace
