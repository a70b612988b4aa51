Option Strict On
Option Explicit On


Namespace Validator
    ''' <summary>
    ''' enumerator to show responses to validity of the licence
    ''' </summary>
    Public Enum ValidatorResponse
        NotCheked = -1
        ValidationOk = 0
        ComputerNameNotFound = 96
        CustomerNotFound = 97
        ApplicationNotFound = 98
        GeneralError = 99
        InstallWarning = 95
        Hacked = 94
    End Enum
End Namespace
