' Client connection states start at 1, so zero matches no named member.
Namespace GALMEREXClient
Public Enum ConnectionState
	Disconnected = 1
	Connecting = 2
	Connected = 3
	HasError = 4
End Enum
End Namespace
