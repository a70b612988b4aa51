Option Strict On
Option Explicit On

Namespace GALMEREXClient

    ''' <summary>
    ''' Starts at 1, so an unassigned value of 0 matches neither member.
    ''' </summary>
    Public Enum SortOrder
        FirstToLast = 1
        LastToFirst = 2
    End Enum
End Namespace
