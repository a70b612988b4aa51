Namespace My
    ''' <summary>
    ''' The WPF My module: My.Application is the running Application, so the view models can reach
    ''' its Dispatcher from worker threads.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Module MyWpfExtension

        <Global.System.Diagnostics.DebuggerNonUserCode()>
        Friend ReadOnly Property Application() As Global.obroLor.Application
            Get
                Return CType(Global.System.Windows.Application.Current, Global.obroLor.Application)
            End Get
        End Property

    End Module
End Namespace
