Imports System.IO
Imports System.Threading
Imports BelreVo.Interop.BelreVoUserInfo
Imports BelreVo.Interop.CoiAddin
Imports DMInterfaces.Pitchbook.Models.PrimitivesApi
Imports DMPresLinkPPT
Imports Extensibility
Imports Microsoft.Win32
Imports Xunit
Imports Excel = Microsoft.Office.Interop.Excel
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

''' <summary>
''' The Excel-to-slides linking engine: PowerPoint's add-in reaches the Excel add-in's handler
''' (RensaLor's dispatcher, through the director) in the Excel it starts (Mono has no running-object
''' table, so the Excel that runs is the one the add-in starts), links the range selected there into
''' the slide and updates it from the workbook.
''' </summary>
<Collection("PowerPoint")>
Public Class LinkingEngineTests

    <Fact>
    Public Sub AnExcelRangeLinkedAsATableAndACellAsTextAreListedAndUpdatedFromTheWorkbook()
        OfficeThread.Run(
            Sub()
                Dim custom As Array = New Object() {}
                StandInSignIn.SignIn("jdoe", "123456")
                Using settings = Registry.CurrentUser.CreateSubKey("Software\BelreVo\OfficeIntegration")
                    settings.SetValue("DisableOfficeCache", 1)
                End Using
                OfficeHost.Program.Register(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HookKeys.reg"))
                ' Under Mono the Excel add-in's libraries must load before the PowerPoint add-in
                ' touches the WPF assemblies Mono lacks: the Excel add-in is started once first.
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
                    sheet.Range("A1").Value = "Region" : sheet.Range("B1").Value = "Sales"
                    sheet.Range("A2").Value = "North" : sheet.Range("B2").Value = 120
                    sheet.Range("A1:B2").Select()

                    Assert.Equal(DMVBLibB.mConst.dmLocateOK, handler.ImportXLRangeAsPPTTable(True))
                    sheet.Range("A2").Select()
                    Assert.Equal(DMVBLibB.mConst.dmLocateOK, handler.ImportCellFromXLAsTextFromPPA(True))
                    Dim table = slide.Shapes(1)
                    Dim text = slide.Shapes(2)
                    Assert.Equal("120", table.Table.Cell(2, 2).Shape.TextFrame.TextRange.Text)
                    Assert.Equal("North", text.TextFrame.TextRange.Text)
                    Assert.Equal(2, handler.TotalNames())

                    sheet.Range("A2").Value = "South"
                    sheet.Range("B2").Value = 150
                    Dim result = handler.UpdateLinkItemsForOIRemote({New ShapeRef(CStr(table.Id), table.Name, CStr(slide.SlideID)), New ShapeRef(CStr(text.Id), text.Name, CStr(slide.SlideID))}, New RefreshShapeLinksOptions With {.Silent = True})

                    Assert.False(result.Error)
                    Assert.Equal("150", table.Table.Cell(2, 2).Shape.TextFrame.TextRange.Text)
                    Assert.Equal("South", text.TextFrame.TextRange.Text)
                    Assert.Equal(2, slide.Shapes.Count)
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
