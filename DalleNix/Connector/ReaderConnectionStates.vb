' Reader connection states, numbered implicitly from 0, so Disconnected is the default.
Namespace Connector

Public Enum ReaderConnectionStates
	Disconnected
	Connected
	Connecting
	ConnectionError
	Down
	Reconnecting
	Unavailable
End Enum
End Namespace
