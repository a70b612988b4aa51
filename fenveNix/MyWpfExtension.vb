Namespace My
    ''' <summary>
    ''' The WPF My module: My.Application is the running Application, so vmMain can reach its
    ''' Dispatcher from the launcher thread.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Module MyWpfExtension

        <Global.System.Diagnostics.DebuggerNonUserCode()>
        Friend ReadOnly Property Application() As Global.fenveNix.Application
            Get
                Return CType(Global.System.Windows.Application.Current, Global.fenveNix.Application)
            End Get
        End Property

    End Module
End Namespace
