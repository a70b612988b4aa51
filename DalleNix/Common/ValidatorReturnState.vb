' Licence check outcomes, numbered 0 to 5 to match the service's ReturnState values.
Namespace Common
Public Enum ValidatorReturnState
	NotChecked = 0
	LicenceOk = 1
	Expired = 2
	Warning = 3
	Disabled = 4
	NotFound = 5
End Enum
End Namespace
