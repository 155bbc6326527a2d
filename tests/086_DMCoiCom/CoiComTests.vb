Imports System.IO
Imports System.Runtime.InteropServices
Imports BelreVo.Interop.BelreVoUserInfo
Imports BelreVo.Interop.CoiAddin
Imports BelreVo.Interop.CoiDirector
Imports Extensibility
Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' While a test registers this assembly under the ProgId that the action map routes
''' PreInit.InitializeWinForms to, this class is that component: it answers with the event's tag.
''' </summary>
<ProgId("Coi.NetEnvironment")>
Public Class AnsweringComponent
    Implements ICoiComponent

    ''' <summary>
    ''' The setter keeps nothing, because answering needs no director.
    ''' </summary>
    Public WriteOnly Property CoiDirectorInternal As ICoiDirectorInternal Implements ICoiComponent.CoiDirectorInternal
        Set(value As ICoiDirectorInternal)
        End Set
    End Property

    Public Sub ProcessCommand(coiEvent As ICoiEvent) Implements ICoiComponent.ProcessCommand
        ' The answer goes into the event's "dm.RetVal" property, which SubmitGeneralEvent returns.
        ' An event without BUTTON_TAG therefore gives "answered " with its trailing space.
        coiEvent.SetProperty("dm.RetVal", "answered " & DMCoiCom.DMCoiLib.GetButtonTagFromCoiEvent(coiEvent))
    End Sub
End Class

''' <summary>
''' DMCoiCom's COI library and settings manager in Excel, with the add-in connected as Office
''' (OfficeHost) connects it.
''' </summary>
Public Class CoiComTests
    Implements IDisposable

    Private ReadOnly _addin As New OfficeAddinClass()
    Private ReadOnly _excel As New Microsoft.Office.Interop.Excel.Application()
    ''' <summary>
    ''' The same empty array is passed to both OnConnection and OnDisconnection.
    ''' </summary>
    Private _custom As Array = New Object() {}

    Public Sub New()
        ' The sign-in comes before the connection and is undone by SignOut in Dispose.
        StandInSignIn.SignIn("jdoe", "123456")
        Using settings = Registry.CurrentUser.CreateSubKey("Software\BelreVo\OfficeIntegration")
            ' DisableOfficeCache is set to 1 for the test's lifetime; Dispose deletes the value.
            settings.SetValue("DisableOfficeCache", 1)
        End Using
        Using hook = Registry.CurrentUser.CreateSubKey("Software\BelreVo\COI\HookKeys\Excel\Coi.NetEnvironment")
            ' The hook key names this assembly for the Coi.NetEnvironment ProgId, the same ProgId
            ' as AnsweringComponent's attribute. Events routed to that ProgId then reach it.
            hook.SetValue("Assembly", GetType(AnsweringComponent).Assembly.GetName().Name)
        End Using
        ' The add-in is connected only after the registry values are written, as at Office
        ' startup.
        _addin.OnConnection(_excel, ext_ConnectMode.ext_cm_Startup, _addin, _custom)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _addin.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, _custom)
        ' After disconnecting, the hook keys in HookKeys.reg from the output directory are
        ' registered again, over the value this test wrote.
        OfficeHost.Program.Register(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HookKeys.reg"))
        Using settings = Registry.CurrentUser.CreateSubKey("Software\BelreVo\OfficeIntegration")
            ' With False, DeleteValue does not throw if the value is already gone.
            settings.DeleteValue("DisableOfficeCache", False)
        End Using
        StandInSignIn.SignOut()
    End Sub

    <Fact>
    Public Sub AGeneralEventReachesItsComponentAndGivesBackItsAnswer()
        Dim coiEvent As ICoiEvent = CreateObject("CoiEvent.CoiEventImpl")
        coiEvent.SetProperty("BUTTON_TAG", "Refresh")

        ' Traced: the event with tag "Refresh" gives "answered Refresh". With no event the tag is
        ' empty, and an event name with no route gives Nothing.
        Assert.Equal("answered Refresh", DMCoiCom.Globals.CoiLib.SubmitGeneralEvent(_excel, "PreInit.InitializeWinForms", coiEvent))
        Assert.Equal("answered ", DMCoiCom.Globals.CoiLib.SubmitGeneralEvent(_excel, "PreInit.InitializeWinForms"))
        Assert.Null(DMCoiCom.Globals.CoiLib.SubmitGeneralEvent(_excel, "Sidebar.Nowhere"))
    End Sub

    <Fact>
    Public Sub TheSettingsManagerKeepsSettingsInTheDirectorWhereTheRibbonReadsThem()
        ' The manager only works once gSettingsMgr is set to a director; the last test shows it
        ' throws without one.
        Dim settingsMgr As New DMCoiCom.SettingsMgr With {.gSettingsMgr = CreateObject("BelreVo.CoiDirector")}
        Dim value As Object = Nothing

        settingsMgr.SetSetting("RalroMex.XLLastFillColor", 255)
        settingsMgr.GetSetting("RalroMex.XLLastFillColor", value)

        ' Both the manager's ByRef read and a direct read from the director give 255, so the
        ' manager stores the setting in the director itself.
        Assert.Equal(255, value)
        Assert.Equal(255, settingsMgr.gSettingsMgr.GetSetting("RalroMex.XLLastFillColor"))
    End Sub

    <Fact>
    Public Sub TheSettingsManagerRefusesBeforeItHasADirectorOrWithoutAName()
        Dim value As Object = Nothing
        Dim withoutDirector As New DMCoiCom.SettingsMgr()
        Dim withDirector As New DMCoiCom.SettingsMgr With {.gSettingsMgr = CreateObject("BelreVo.CoiDirector")}
        ' Reading with no director throws ApplicationException, and so does writing an empty name
        ' when a director is set.
        Assert.Throws(Of ApplicationException)(Sub() withoutDirector.GetSetting("RalroMex.XLLastFillColor", value))
        Assert.Throws(Of ApplicationException)(Sub() withDirector.SetSetting("", 1))
    End Sub
End Class
