Option Strict On
Option Explicit On

Namespace GALMEREXClient
    ''' <summary>
    ''' Numbering starts at 1, so an unassigned value of 0 matches no named member.
    ''' </summary>
    Public Enum ConnectionState
        Disconnected = 1
        Connecting = 2
        Connected = 3
        HasError = 4
    End Enum
End Namespace
