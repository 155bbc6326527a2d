Imports System.IO
Imports System.Threading
Imports BelreVo.Interop.BelreVoUserInfo
Imports BelreVo.Interop.CoiAddin
Imports DMPresLinkPPT
Imports Extensibility
Imports Microsoft.Win32
Imports Xunit
Imports Excel = Microsoft.Office.Interop.Excel
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

''' <summary>
''' Editing a linked shape's source (the Linked Items Wizard's Edit, the EditSource window; WPF,
''' followed through the code): its View Source opens the source workbook writable in the Excel the
''' add-in starts with the linked range selected, and its OK updates the shape from the edited
''' workbook.
''' </summary>
<Collection("PowerPoint")>
Public Class EditSourceTests

    <Fact>
    Public Sub EditingALinkedTablesSourceOpensItWritableWithTheRangeSelectedAndUpdatesTheTableFromTheEdit()
        OfficeThread.RunWithExcel(
            Sub(handler, slide, excel)
                ' A GUID in the name keeps each run's workbook apart, and the Finally block
                ' deletes the file whatever the outcome.
                Dim bookFile As String = Path.Combine(Path.GetTempPath(), "EditSource" & Guid.NewGuid().ToString("N") & ".xlsx")
                Try
                    Dim book As Excel.Workbook = excel.Workbooks.Add()
                    Dim sheet As Excel.Worksheet = book.Worksheets(1)
                    sheet.Range("A1").Value = "Region" : sheet.Range("B1").Value = "Sales"
                    sheet.Range("A2").Value = "North" : sheet.Range("B2").Value = 120
                    book.SaveAs(bookFile)
                    sheet.Range("A1:B2").Select()
                    Assert.Equal(DMVBLibB.mConst.dmLocateOK, handler.ImportXLRangeAsPPTTable(True))
                    book.Close(False)
                    Dim table = slide.Shapes(1)
                    Dim items As New DMVBLibB.iCollection()
                    For Each item In DirectCast(handler.GetLinkedItems(table), IEnumerable)
                        items.Add(item)
                    Next
                    ' iCollection.Item is one-based, so Item(1) is the table's single link.
                    Dim source As DMVBLibB.iSrcLM = DirectCast(items.Item(1), cLinkItem).SrcLM

                    Assert.Equal(DMVBLibB.mConst.dmLocateOK, mPPTDLL.ShowSourceForEdit(source))

                    Dim edited As Excel.Workbook = excel.ActiveWorkbook
                    Assert.Equal(Path.GetFileName(bookFile), edited.Name)
                    Assert.False(edited.ReadOnly)
                    ' Address(False, False) gives the range without "$" signs, so the check
                    ' compares against "A1:B2" and not "$A$1:$B$2".
                    Assert.Equal("A1:B2", DirectCast(excel.Selection, Excel.Range).Address(False, False))

                    ' The edit is only made in memory and never saved, so the update has to read
                    ' the open workbook for the table to show "175".
                    edited.Worksheets(1).Range("B2").Value = 175
                    mPPTDLL.UpdateLinkItems(items, DBNull.Value, False, False, True, Nothing, True)

                    Assert.Equal("175", table.Table.Cell(2, 2).Shape.TextFrame.TextRange.Text)
                    ' After the update the edited workbook is still among Excel's open workbooks.
                    Assert.Contains(edited, excel.Workbooks.Cast(Of Excel.Workbook))
                Finally
                    If File.Exists(bookFile) Then File.Delete(bookFile)
                End Try
            End Sub)
    End Sub

    <Fact>
    Public Sub TheTaskPanesShowWizardOpensTheLinkedItemsWizard()
        ' This test needs no Excel, so it connects its own add-in to a new PowerPoint with one
        ' presentation, doing the same steps as ConnectedPowerPoint.
        OfficeThread.Run(
            Sub()
                Dim custom As Array = New Object() {}
                StandInSignIn.SignIn("jdoe", "123456")
                OfficeHost.Program.Register(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HookKeys.reg"))
                Dim ppt As New PowerPoint.Application()
                ppt.Presentations.Add()
                Dim pptAddin As New OfficeAddinClass()
                pptAddin.OnConnection(ppt, ext_ConnectMode.ext_cm_Startup, pptAddin, custom)
                Try
                    ' The action name is sent as a general event, which is the route the task
                    ' pane's Show Wizard takes.
                    Global.DMCoiCom.Globals.CoiLib.SubmitGeneralEvent(ppt, "RalroMexPowerPoint.ShowWizard")

                    ' Assert.Single fails when zero or several Linked Items Wizard forms are open.
                    Dim wizard = Assert.Single(System.Windows.Forms.Application.OpenForms.OfType(Of fLinkedItems)())
                    ' The wizard is closed here so that no open form carries over into later tests
                    ' in the collection.
                    wizard.Close()
                Finally
                    ' Disconnecting and signing out sit in Finally so they happen even when the
                    ' assertions fail.
                    pptAddin.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, custom)
                    StandInSignIn.SignOut()
                End Try
            End Sub)
    End Sub

End Class
