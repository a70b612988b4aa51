' Stages of loading results, numbered 0 to 2: first load, normal run, end of list.
Namespace GALMEREXClient
Public Enum ResultLoadState
	FirstLoad
	NormalRun
	EndOfList
End Enum
End Namespace
