Namespace GALMEREXServer
''' <summary>
''' Every member has an explicit number, so a new member must take an unused value.
''' </summary>
Public Enum GALMEREXCommandType

    'START: Connection negotiation
    Identification = 0
    FullSync = 1
    ''' <summary>
    ''' Value 2 is skipped here, so TimeSync is 3.
    ''' </summary>
    TimeSync = 3
    '============================================================================

    'Control commands. These update clock(s)
    LocalUpdateContestant = 4
    SetClock = 5
    AddClock = 6
    RemoveClock = 7

    SetDisplayType = 8
    '============================================================================

    'Data commands. These update distance settings
    RemoveDistance = 9
    '============================================================================

    'Result commands. These are used to display results
    AddContestant = 10
    AddContestants = 11
    StartSync = 12
    EndSync = 13
    UpdateContestantToDisplay = 14
    '============================================================================

End Enum
End Namespace
