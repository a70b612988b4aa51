' Classifies tags as start, finish or unknown; Unknown is 0, the default value.
Namespace Common
Public Enum enumTagType As Integer
    FinishTag = 1
    StartTag = 2
    Unknown = 0
End Enum
End Namespace
