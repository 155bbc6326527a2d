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
    Inherits ConnectedPowerPoint

    Private ReadOnly _slide As PowerPoint.Slide

    Public Sub New()
        _slide = _presentation.Slides.Add(1, PowerPoint.PpSlideLayout.ppLayoutBlank)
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
        OfficeThread.RunWithExcel(
            Sub(handler, slide, excel)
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
            End Sub)
    End Sub

End Class
