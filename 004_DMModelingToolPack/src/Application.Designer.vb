Option Strict Off
Option Explicit On


Friend Class Application
    Inherits Global.System.Windows.Application
    
    <Global.System.Diagnostics.DebuggerHiddenAttribute()>  _
    Friend ReadOnly Property Info() As Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        Get
            Dim Ret As Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo = Nothing
            If Ret Is Nothing Then
                Ret = New Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(Global.System.Reflection.Assembly.GetExecutingAssembly)
            End If
            Return Ret
        End Get
    End Property
End Class
