Imports System.Windows.Controls

Partial Public Class ucPleaseWait
    Inherits UserControl

    ''' <summary>
    ''' The rotation is started entirely by the Loaded trigger in the XAML.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub

End Class
