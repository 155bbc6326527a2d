Imports System.IO
Imports BelreVo.Interop.BelreVoUserInfo
Imports BelreVo.Interop.CoiAddin
Imports Extensibility
Imports Microsoft.Win32
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

''' <summary>
''' A test class's PowerPoint add-in, connected to the stand-in PowerPoint with one new presentation as
''' Office (OfficeHost) connects it: the director creates its COI component (DMPresLinkPPT_NET.iPublic,
''' registered in HookKeys.reg) and routes the RalroMexPowerPoint actions to iGlobal; signed in.
''' </summary>
Public MustInherit Class ConnectedPowerPoint
    Implements IDisposable

    Protected ReadOnly _addin As New OfficeAddinClass()
    Protected ReadOnly _ppt As New PowerPoint.Application()
    Protected ReadOnly _presentation As PowerPoint.Presentation
    Protected _custom As Array = New Object() {}

    Protected Sub New()
        StandInSignIn.SignIn("jdoe", "123456")
        Using settings = Registry.CurrentUser.CreateSubKey("Software\BelreVo\OfficeIntegration")
            settings.SetValue("DisableOfficeCache", 1)
        End Using
        OfficeHost.Program.Register(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HookKeys.reg"))
        _presentation = _ppt.Presentations.Add()
        _addin.OnConnection(_ppt, ext_ConnectMode.ext_cm_Startup, _addin, _custom)
    End Sub

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        _addin.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, _custom)
        Using settings = Registry.CurrentUser.CreateSubKey("Software\BelreVo\OfficeIntegration")
            settings.DeleteValue("DisableOfficeCache", False)
        End Using
        StandInSignIn.SignOut()
    End Sub

End Class
