Imports Xunit

''' <summary>
''' The task pane's view of the workbook's links (110's DMCOMOffice), which finds the live dispatcher
''' through DMCoiCom and calls it by the type the DM factory names; a context link's note.
''' </summary>
Partial Public Class DispatcherTests

    <Fact>
    Public Sub TheTaskPaneExportsTheLinksTheDispatcherKeepsInTheWorkbook()
        _thread.Run(Sub()
                        BelreVo.TaskPane.Lib.Globals.InitializeOfficeApplication(_excel)
                        Dim source As New DMLinkLibB.iSource With {.UpdateValue = "120"}
                        source.DocDefn.DocLocations.Add("C:\Filings\Annual report.pdf")
                        ' Selecting B2 makes it the active cell, so the link written by the update
                        ' below is expected back at "Sheet1!B2".
                        _sheet.Range("B2").Select()
                        Dim handler As Dispatcher = DMCoiCom.Globals.CoiLib.GetDMCoiHandler(_excel, True)
                        ' The source's encrypted XML goes to the dispatcher, and the update must
                        ' report success before the workbook is exported.
                        Assert.True(handler.DMXLinkUpdateFromIE5(source.EncryptedXML(), False))

                        Dim links = New BelreVo.TaskPane.RalroMex.DMCOMOffice().DMXLinkExportLinkInfoFromWkb(_excel.ActiveWorkbook)

                        ' Assert.Single fails on zero or several exported items; the one item is
                        ' cast to read its sheet-qualified address.
                        Assert.Equal("Sheet1!B2", CType(Assert.Single(links), DMInterfaces.ILinkedItemPiece).FullAddress)
                    End Sub)
    End Sub

    <Fact>
    Public Sub AContextLinkNotesTheSourcesValueInTheCellUnderTheExcelUsersName()
        _thread.Run(Sub()
                        ' The user name is set before the update so the note written in the cell
                        ' begins with it.
                        _excel.UserName = "Ann Analyst"
                        Dim source As New DMLinkLibB.iSource With {.UpdateValue = "120"}
                        _sheet.Range("C3").Select()
                        Dim handler As Dispatcher = DMCoiCom.Globals.CoiLib.GetDMCoiHandler(_excel, True)

                        ' Passing visContext as True makes this a context link, which leaves a
                        ' note on C3.
                        Assert.True(handler.DMXLinkUpdateFromIE5(source.EncryptedXML(), False, visContext:=True))

                        ' The expected note is the user name, a colon, a line feed, then the
                        ' UpdateValue "120"; TrimEnd drops any trailing whitespace.
                        Assert.Equal("Ann Analyst:" & vbLf & "120", _sheet.Range("C3").Comment.Text().TrimEnd())
                    End Sub)
    End Sub

End Class
