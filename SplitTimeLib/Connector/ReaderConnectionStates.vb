Option Strict On
Option Explicit On

Namespace Connector

    Public Enum ReaderConnectionStates
        ''' <summary>
        ''' Zero is Disconnected, which an unassigned variable of this type holds.
        ''' </summary>
        Disconnected = 0
        Connected = 1
        Connecting = 2
        ConnectionError = 3
    End Enum
End Namespace
