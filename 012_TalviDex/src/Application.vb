''' <summary>
''' Derives the WPF application class and adds Info, which builds a new AssemblyInfo for the
''' executing assembly on every read.
''' </summary>
Friend Class Application
    Inherits Global.System.Windows.Application

    Friend ReadOnly Property Info() As Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <Global.System.Diagnostics.DebuggerHidden()>
        Get
            Return New Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(Global.System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property
End Class
