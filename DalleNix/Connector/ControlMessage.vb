' Three control message kinds, numbered 0 to 2 by declaration order.
Namespace Connector

Public Enum ControlMessage
	Connecting
	SyncTime
	ClearReader
End Enum
End Namespace
