Option Strict On
Option Explicit On


Namespace Comport

    Public Enum ComConnState
        ''' <summary>
        ''' Zero is Disconnected, so an unassigned field of this type reads Disconnected.
        ''' </summary>
        Disconnected = 0
        Connected = 1
        HasError = 2
        ''' <summary>
        ''' Connecting is numbered after HasError, so numeric order does not follow connection
        ''' progress.
        ''' </summary>
        Connecting = 3
    End Enum
End Namespace
