Option Strict Off
Option Explicit On

Imports DalleNix.Common

Namespace Connector

    ''' <summary>
    ''' VmConnectorVirtualiPico is the connector for the devices inside the pelviRia
    ''' </summary>
    Public Class vmConnectorVirtualiPico : Inherits mBase

    End Class
End Namespace
