' Kinds of connection, with Unknown as 0 so an unset value reads unknown.
Namespace GALMEREXServer
Public Enum TypeOfConnection
    Unknown = 0
    Scoreboard = 1
    SpeakerAid = 2
    LiveStream = 3
    SingleLiveClock = 4
    FullLiveClock = 5
    TimeOfDay =6
End Enum
End Namespace
