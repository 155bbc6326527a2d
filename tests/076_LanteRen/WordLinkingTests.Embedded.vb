Imports BelreVo.Interop.CoiAddin
Imports Extensibility
Imports LanteRen
Imports Xunit
Imports Word = Microsoft.Office.Interop.Word

''' <summary>
''' Ranges Excel sends to Word as embedded objects: Excel's add-in (connected, after Word's, to
''' the Excel Word starts) saves the range as a workbook of its own, which Word embeds.
''' </summary>
Partial Public Class WordLinkingTests

    <Fact>
    Public Sub ARangeSentAsAnEmbeddedSheetIsEmbeddedAndEmbeddedAgainAtItsSizeOnUpdate()
        Dim excelAddin As New OfficeAddinClass()
        excelAddin.OnConnection(mXLA.GetXL(False), ext_ConnectMode.ext_cm_Startup, excelAddin, _custom)
        Try
            _word.Selection.SetRange(20, 20)

            Assert.Equal(1, _global.QuickGrabFromXL(New Object() {"", False, False, DMVBLibB.iVBLibConst2.dmDestEmbXLS, False}))

            Dim embedded As Word.InlineShape = _document.Content.InlineShapes(1)
            Assert.Equal((Word.WdInlineShapeType.wdInlineShapeEmbeddedOLEObject, "Excel.Sheet.12"), (embedded.Type, embedded.OLEFormat.ProgID))
            Dim item As cLinkObject = _global.LinkedItemsInDoc().Item(1)
            Assert.Equal(DMVBLibB.mConst.dmDestEmbXLS, item.DestType)
            embedded.Width = 150
            Assert.Equal(1, _global.UpdateAllSilent())
            Assert.Equal(1, _document.Content.InlineShapes.Count)
            Assert.NotSame(embedded, _document.Content.InlineShapes(1))
            Assert.Equal(150.0F, _document.Content.InlineShapes(1).Width)
        Finally
            excelAddin.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, _custom)
        End Try
    End Sub

End Class
