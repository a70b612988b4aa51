Option Strict On
Option Explicit On
Namespace Common
    ''' <summary>
    ''' Values run from -2 to 2, so zero is HHMMSSDD, the value an unassigned field of this type
    ''' holds.
    ''' </summary>
    Public Enum TagFormatStyle
        StandardShortTimeAndDate = -2
        StandardLongDateAndTime = -1
        HHMMSSDD = 0
        HHMMSS = 1
        IAAFRules = 2
    End Enum
End Namespace
