''' <summary>
''' Exposes the executing assembly's metadata, such as title and version, through a new AssemblyInfo
''' object on each read.
''' </summary>
Public Class Application

    <System.Diagnostics.DebuggerHidden()>
    Friend ReadOnly Property Info() As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        Get
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property

End Class
