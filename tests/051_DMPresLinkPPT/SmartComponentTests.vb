Imports System.IO
Imports BelreVo.Interop.BelreVoUserInfo
Imports BelreVo.Interop.CoiAddin
Imports DMPresLinkPPT
Imports Extensibility
Imports Microsoft.Office.Core
Imports Microsoft.Win32
Imports Xunit
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

''' <summary>
''' Smart components: a linked shape that carries the SMARTCOMPTAG tag (naming its title shape)
''' and, for each variant it can switch to, a tag of the variant's name holding that variant's link.
''' The add-in is connected to the stand-in PowerPoint as Office connects it.
''' </summary>
<Collection("PowerPoint")>
Public Class SmartComponentTests
    Implements IDisposable

    Private ReadOnly _addin As New OfficeAddinClass()
    Private ReadOnly _ppt As New PowerPoint.Application()
    Private ReadOnly _slide As PowerPoint.Slide
    Private _custom As Array = New Object() {}

    Public Sub New()
        StandInSignIn.SignIn("jdoe", "123456")
        Using settings = Registry.CurrentUser.CreateSubKey("Software\BelreVo\OfficeIntegration")
            settings.SetValue("DisableOfficeCache", 1)
        End Using
        OfficeHost.Program.Register(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HookKeys.reg"))
        _slide = _ppt.Presentations.Add().Slides.Add(1, PowerPoint.PpSlideLayout.ppLayoutBlank)
        _addin.OnConnection(_ppt, ext_ConnectMode.ext_cm_Startup, _addin, _custom)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _addin.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, _custom)
        Using settings = Registry.CurrentUser.CreateSubKey("Software\BelreVo\OfficeIntegration")
            settings.DeleteValue("DisableOfficeCache", False)
        End Using
        StandInSignIn.SignOut()
    End Sub

    ''' <summary>
    ''' The ribbon's dynamic menu is rebuilt for the selection (a selected title stands for its
    ''' component): the groups of the variants the component carries, the variant it shows enabled.
    ''' </summary>
    <Fact>
    Public Sub TheMenuListsTheVariantsOfTheSelectedTitlesComponentWithTheOnesItCarriesEnabled()
        Dim title = _slide.Shapes.AddTextbox(MsoTextOrientation.msoTextOrientationHorizontal, 10, 10, 300, 30)
        Dim component = _slide.Shapes.AddTable(2, 2, 10, 50, 300, 100)
        component.Tags.Add("SMARTCOMPTAG", $"<SmartComponent TitleShapeID=""{title.Id}"" />")
        component.Tags.Add("FDS_KEY_STATS", "<Main AddrActual=""A1:B2"" />")
        title.Select()

        Global.DMCoiCom.Globals.CoiLib.SubmitGeneralEvent(_ppt, "RalroMexPowerPoint.UpdateSmartComponentDynamicMenu")

        Dim menu As Object = Nothing
        mDOM.SettingsMgr.GetSetting("RalroMex.UpdateSmartComponentPowerPointDynamicMenu", menu)
        Dim xml = XElement.Parse("<menu>" & CStr(menu) & "</menu>")
        Assert.Equal({"Tables", "separator"}, xml.Elements("menuSeparator").Select(Function(separator) separator.@id))
        Dim buttons = xml.Elements("button").ToDictionary(Function(button) button.@label, Function(button) button.@enabled)
        Assert.Equal(5, buttons.Count)
        Assert.Equal("true", buttons("&Key Stats"))
        Assert.Equal("false", buttons("&Management"))
        Dim keyStats = xml.Elements("button").First(Function(button) button.@label = "&Key Stats")
        Assert.Equal("RalroMexPowerPoint.ReplaceSmartComponent", keyStats...<Action>.First().@ActionID)
        Assert.Equal("FDS_KEY_STATS", BelreVo.Utilities.Office.SmartComponent.MenuInfo.FromJson(keyStats.@tag).TagName)
    End Sub

End Class
