' Serializable name/value string pair that holds contestant extra data; the two-argument
' constructor fills both.
Imports System.Runtime.Serialization

<DataContract>
Public Class KeyPairObject
    <DataMember>
    Public Property KeyName As String
    <DataMember>
    Public Property KeyValue As String
    Public Sub New()
    End Sub
    Public Sub New(sKey As String, sValue As String)
        KeyName = sKey
        KeyValue = sValue
    End Sub
End Class
