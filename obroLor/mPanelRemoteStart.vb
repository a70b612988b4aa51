' Keeps a reference to the owning vmRemoteManagement, set by the constructor, and has no other
' state or commands.
Imports System.Net.Mail
Imports System.Data.OleDb
Public Class mPanelRemoteStart
    Inherits mBase
    Private _MyParent As vmRemoteManagement
    Public Property MyParent As vmRemoteManagement
        Get
            Return _MyParent
        End Get
        Set(value As vmRemoteManagement)
            _MyParent = value
        End Set
    End Property
    Public Sub New(DF As vmRemoteManagement)
        MyParent = DF
    End Sub

End Class
