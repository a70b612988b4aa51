Option Strict On
Option Explicit On


''' <summary>
''' Things that indicate the contestants feeling about the run
''' Startstate DNS
''' Start Accepted Go to Started 
''' Passing the finishing point, complete his run and is "Finished"
''' If unable, or unwilling to finish, he is classsed "DNF" 
''' If dissatisfied/discovered punching by conmpetitors, he can resolve  to only count the run as "Completed test" and be classsed "DQ"
''' </summary>
Public Enum ContestantState
    Idle = 1
    Started = 2
    Finished = 3
    DQ = 4
    DNS = 5
    DNF = 6
End Enum

''' <summary>
''' Used to switch between prestart, runtime and last results
''' </summary>
Public Enum ScoreboardState
    StateDefault = 0
    StateResult = 1 'Markings showing last result on screen
    StateLive = 2 ' Runtime markings important to see of runtime
End Enum
