Option Strict Off
Option Explicit On


Namespace VbaForms
Partial Public Class fUserSettings
	Inherits DMVBLibB.ValidSettingCompatibleWindow
	Implements System.Windows.Markup.IComponentConnector
	

    ''' <summary>
    ''' Set on the first InitializeComponent call, so any later call returns early and the XAML is
    ''' loaded into this window only once.
    ''' </summary>
    Private _contentLoaded As Boolean

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")> _
    Public Sub InitializeComponent() Implements Global.System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = True
        Dim resourceLocater As System.Uri = New System.Uri("/DMFastTrack_NET;component/vbaforms/fusersettings.xaml", System.UriKind.Relative)

        System.Windows.Application.LoadComponent(Me, resourceLocater)
    End Sub

    ''' <summary>
    ''' Hooks the view's elements to the fields by connection id; the view (vbaforms/fusersettings.xaml,
    ''' written without x:Class) carries none, so InitializeFields joins the fields by name instead.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>
    Public Sub Connect(connectionId As Integer, target As Object) Implements Global.System.Windows.Markup.IComponentConnector.Connect
        _contentLoaded = True
    End Sub
End Class
End Namespace
