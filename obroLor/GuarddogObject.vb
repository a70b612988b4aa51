' Serializable marker that records the local time at its creation.
Imports System.Runtime.Serialization

<DataContract>
Public Class GuarddogObject
    Sub New()
        Timestamp = Now
    End Sub

    <DataMember>
    Public Property Timestamp As Date
End Class
