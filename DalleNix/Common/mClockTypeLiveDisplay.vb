' Adds no members to mBase, so it carries only notification and disposal support.
Namespace Common
Public Class mClockTypeLiveDisplay
    Inherits Common.mBase

End Class
End Namespace
