Namespace Common
''' <summary>
''' Members have implicit values 0 to 6, so an unset variable reads as Unavailable, not NotChecked.
''' </summary>
Public Enum enumIpState
	Unavailable		'ip is localhost ie "127.0.0.1" or "100.0.0.1" or hostname
	Available		'ip is connected with st100 service
	NotAValidIPAddress	'ip is not recognised as an ip address
	PortClosed 'ip is an IP address and responds to a ping but port is not open
	Unreachable	'ip is not found or does not answer as st100 is not running or disconnected
	NotChecked 	'ip has this status when it has never been checked before

	Connected
End Enum
End Namespace
