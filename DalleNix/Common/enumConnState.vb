' Two connection states with fixed codes: 100 for disconnected, 99 for connected.
Namespace Common
Public Enum enumConnState
    Disconnected = 100
    Connected = 99
End Enum
End Namespace
