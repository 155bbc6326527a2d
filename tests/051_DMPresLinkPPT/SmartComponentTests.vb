Imports System.IO
Imports System.Threading
Imports DMInterfaces.Pitchbook.Models.PrimitivesApi
Imports BelreVo.Interop.BelreVoUserInfo
Imports BelreVo.Interop.CoiAddin
Imports DMPresLinkPPT
Imports Extensibility
Imports Microsoft.Office.Core
Imports Microsoft.Win32
Imports Xunit
Imports Excel = Microsoft.Office.Interop.Excel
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

''' <summary>
''' A smart component switched by OiRemote, on an Office thread of its own with the Excel add-in
''' (no add-in connected on the runner's thread, see LinkingEngineTests).
''' </summary>
<Collection("PowerPoint")>
Public Class SmartComponentSwitchTests

    ''' <summary>
    ''' OiRemote's switch (iGlobal.SwitchSmartComponent): a component linked from an Excel range
    ''' and its title linked from a cell (a table of one, as a title linked as text is written in another
    ''' form than OiRemote's tagger reads) take the chosen variant's links and are updated from them.
    ''' </summary>
    <Fact>
    Public Sub SwitchingAComponentRelinksItAndItsTitleToTheVariantAndUpdatesThemFromExcel()
        OfficeThread.Run(
            Sub()
                Dim custom As Array = New Object() {}
                StandInSignIn.SignIn("jdoe", "123456")
                Using settings = Registry.CurrentUser.CreateSubKey("Software\BelreVo\OfficeIntegration")
                    settings.SetValue("DisableOfficeCache", 1)
                End Using
                OfficeHost.Program.Register(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HookKeys.reg"))
                ' The Excel add-in's libraries load before the PowerPoint add-in's (see LinkingEngineTests).
                Dim firstAddin As New OfficeAddinClass()
                firstAddin.OnConnection(New Excel.Application(), ext_ConnectMode.ext_cm_Startup, firstAddin, custom)
                firstAddin.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, custom)
                Dim ppt As New PowerPoint.Application()
                Dim slide = ppt.Presentations.Add().Slides.Add(1, PowerPoint.PpSlideLayout.ppLayoutBlank)
                Dim pptAddin As New OfficeAddinClass()
                pptAddin.OnConnection(ppt, ext_ConnectMode.ext_cm_Startup, pptAddin, custom)
                Dim handler As iGlobal = Global.DMCoiCom.Globals.CoiLib.SubmitGeneralEvent(ppt, "RalroMexPowerPoint.GetDMCoiHandler")
                mDOM.ExcelIsRunning(True, False)
                Dim excel As Excel.Application = mXLA.GetOpenXL(False)
                Dim excelAddin As New OfficeAddinClass()
                excelAddin.OnConnection(excel, ext_ConnectMode.ext_cm_Startup, excelAddin, custom)
                Try
                    Dim sheet As Excel.Worksheet = excel.Workbooks.Add().Worksheets(1)
                    sheet.Range("A1").Value = "Sales by region" : sheet.Range("D1").Value = "Share by segment"
                    sheet.Range("A2").Value = "North" : sheet.Range("B2").Value = 120
                    sheet.Range("D2").Value = "Retail" : sheet.Range("E2").Value = 40
                    sheet.Range("A2:B2").Select()
                    Assert.Equal(DMVBLibB.mConst.dmLocateOK, handler.ImportXLRangeAsPPTTable(True))
                    sheet.Range("A1").Select()
                    Assert.Equal(DMVBLibB.mConst.dmLocateOK, handler.ImportXLRangeAsPPTTable(True))
                    Dim component = slide.Shapes(1), title = slide.Shapes(2)
                    component.Tags.Add("SMARTCOMPTAG", $"<SmartComponent TitleShapeID=""{title.Id}"" />")
                    component.Tags.Add("FDS_KEY_STATS", "<Main LMFriendly=""Sheet1!D2:E2"" Address=""Sheet1!D2:E2"" AddrAdjusted=""Sheet1!D2:E2"" />")
                    title.Tags.Add("FDS_KEY_STATS", "<Main LMFriendly=""Sheet1!D1"" Address=""Sheet1!D1"" AddrAdjusted=""Sheet1!D1"" />")
                    Dim width = component.Width

                    Dim switched = handler.SwitchSmartComponent(New ShapeRef(CStr(component.Id), component.Name, CStr(slide.SlideID)), "FDS_KEY_STATS")

                    Assert.Equal(2, switched.Length)
                    Assert.Equal({"Retail", "40"}, {component.Table.Cell(1, 1).Shape.TextFrame.TextRange.Text, component.Table.Cell(1, 2).Shape.TextFrame.TextRange.Text})
                    Assert.Equal(width, component.Width)
                    Assert.Equal("Share by segment", title.Table.Cell(1, 1).Shape.TextFrame.TextRange.Text)
                    Assert.Equal({CStr(component.Id), CStr(title.Id)}, switched.Select(Function(shape) shape.Id))
                Finally
                    excelAddin.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, custom)
                    pptAddin.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, custom)
                    Using settings = Registry.CurrentUser.CreateSubKey("Software\BelreVo\OfficeIntegration")
                        settings.DeleteValue("DisableOfficeCache", False)
                    End Using
                    StandInSignIn.SignOut()
                End Try
            End Sub)
    End Sub

End Class
