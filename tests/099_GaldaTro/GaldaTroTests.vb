Imports BelreVo.Interop.BelreVoUserInfo
Imports BelreVo.Interop.CoiAddin
Imports Extensibility
Imports Microsoft.Office.Interop
Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' GaldaTro (DMXLLibB_NET), the Excel library of the Visual Basic add-ins, started on the stand-in
''' Excel as RensaLor starts it (iXLLibPublic.Init) once the add-in is connected, and driven through its public objects.
''' </summary>
Public Class GaldaTroTests
    Implements IDisposable

    Private ReadOnly _excel As New Excel.Application()
    ''' <summary>
    ''' The library object is created with the fixture but started only after the add-in is
    ''' connected.
    ''' </summary>
    Private ReadOnly _lib As New GaldaTro.iXLLibPublic()
    Private ReadOnly _sheet As Excel.Worksheet
    Private ReadOnly _addin As New OfficeAddinClass()
    Private _custom As Array = New Object() {}

    Public Sub New()
        StandInSignIn.SignIn("jdoe", "123456")
        ' The order is sign in, connect, add a workbook, then Init with the same Excel.
        _addin.OnConnection(_excel, ext_ConnectMode.ext_cm_Startup, _addin, _custom)
        _excel.Workbooks.Add()
        ' The new workbook's active sheet is its first, Sheet1, the sheet the camera picture's
        ' formula names.
        _sheet = CType(_excel.ActiveSheet, Excel.Worksheet)
        _lib.Init(_excel)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _addin.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, _custom)
        StandInSignIn.SignOut()
        ' With False, the delete does not throw if the key is missing, so a BlackFonts value
        ' written by the toggle test does not reach the next test.
        Registry.CurrentUser.DeleteSubKeyTree("SOFTWARE\BelreVo\RalroMex\PresLink", False)
    End Sub

    <Fact>
    Public Sub BlackFontsToggleFlipsTheStoredSetting()
        Dim fonts = _lib.BlackFontsSettings()
        fonts.InitializeBlackFonts(_excel)
        ' The null-conditional read gives Nothing when the PresLink key does not exist yet.
        Dim before = CStr(Registry.CurrentUser.OpenSubKey("SOFTWARE\BelreVo\RalroMex\PresLink")?.GetValue("BlackFonts"))

        fonts.ToggleAutoColor()

        Dim after = CStr(Registry.CurrentUser.OpenSubKey("SOFTWARE\BelreVo\RalroMex\PresLink").GetValue("BlackFonts"))
        Assert.NotEqual(CBool(before), CBool(after))
        ' The toggle also writes the director's RalroMex.PPTBlackFont setting, which matches the
        ' new registry value.
        Assert.Equal(CBool(after), CBool(CType(CreateObject("BelreVo.CoiDirector"), BelreVo.Interop.CoiDirector.ICoiDirectorInternal).GetSetting("RalroMex.PPTBlackFont")))
    End Sub

    <Fact>
    Public Sub AChangeCapturedForUndoIsUndoneAndRedone()
        Dim undo = _lib.iUndoRedo()
        ' Both stacks are emptied so only this test's capture is on them.
        undo.ClearUndoStack()
        undo.ClearRedoStack()
        _sheet.Range("A1").Formula = "=B1*2"
        _sheet.Range("A2").Value = 3

        ' A1:A2 is captured as it stands (=B1*2 and 3) under "Smart Fill". SetGenericUndo then
        ' makes that capture the step that undo returns to.
        undo.CaptureGenericUndo(_sheet.Range("A1:A2"), "Smart Fill")
        undo.SetGenericUndo()
        _sheet.Range("A1").Formula = "=B1*3"
        _sheet.Range("A2").Value = 4
        Dim caption As String = Nothing

        ' DMUndoSet returns True when an undo step is set and hands back its caption ByRef.
        Assert.True(undo.DMUndoSet(caption))
        Assert.Contains("Smart Fill", caption)
        ' Undo restores the captured formula and value; Redo puts the later ones back.
        undo.DMUndo()
        Assert.Equal("=B1*2", CStr(_sheet.Range("A1").Formula))
        Assert.Equal(3, CInt(_sheet.Range("A2").Value))
        undo.DMRedo()
        Assert.Equal("=B1*3", CStr(_sheet.Range("A1").Formula))
        Assert.Equal(4, CInt(_sheet.Range("A2").Value))
    End Sub

    <Fact>
    Public Sub FontColoursAreReadAndWrittenAsPropertyCollections()
        _sheet.Range("A1").Font.Color = 255
        _sheet.Range("B1").Font.Color = 65280

        ' One entry is read per cell of A1:B1, in order. Writing them to C1:D1 in the same order
        ' gives C1 A1's 255 and D1 B1's 65280.
        Dim colours = GaldaTro.ExcelRangeFormatHelper.GetExcelRangePropertyCollection("A1:B1", BelreVo.Interop.DMNative.ExcelPropertyArrayOperation.colorFont)
        GaldaTro.ExcelRangeFormatHelper.SetExcelRangePropertyCollection("C1:D1", BelreVo.Interop.DMNative.ExcelPropertyArrayOperation.colorFont, colours)

        Assert.Equal(255, CInt(_sheet.Range("C1").Font.Color))
        Assert.Equal(65280, CInt(_sheet.Range("D1").Font.Color))
    End Sub

    <Fact>
    Public Sub APropertyCollectionHoldsOneEntryPerCellOfTheRange()
        Dim colours = GaldaTro.ExcelRangeFormatHelper.GetExcelRangePropertyCollection("A1:B2", BelreVo.Interop.DMNative.ExcelPropertyArrayOperation.colorFont)

        ' A1:B2 spans 2 by 2 cells, so there are 4 entries.
        Assert.Equal(4, colours.Length)
    End Sub

    <Fact>
    Public Sub AutoColorOnEntryColoursANumberWithHyperlinkColouringOnBeforeTheLinkProductIsLoaded()
        _sheet.Range("A1").Value = 5
        Using settings = Registry.CurrentUser.CreateSubKey("Software\BelreVo\RalroMex\AutoColor")
            ' HyperLinks is "True" only around the call; the Finally deletes the key again.
            settings.SetValue("HyperLinks", "True")
        End Using
        Try
            _lib.iAutoColor().AutoColorOnEntry(_sheet.Range("A1"))
        Finally
            Registry.CurrentUser.DeleteSubKeyTree("Software\BelreVo\RalroMex\AutoColor", False)
        End Try

        ' The input colour's default, blue.
        Assert.Equal(16711680.0, CDbl(_sheet.Range("A1").Font.Color))
    End Sub

    <Fact>
    Public Sub PageBreaksAreRestoredSheetBySheet()
        Dim book = _excel.ActiveWorkbook
        ' Without arguments, Add inserts a sheet before the active one. The workbook then has two
        ' sheets, and the new one is sheet 1.
        book.Worksheets.Add()
        CType(book.Worksheets(1), Excel.Worksheet).DisplayPageBreaks = True
        ' The restorer records each sheet's DisplayPageBreaks when it is constructed: True for
        ' sheet 1 and False for sheet 2.
        Dim restorer As New GaldaTro.PageBreakRestorer(book)
        For Each sheet As Excel.Worksheet In book.Worksheets
            ' Every sheet is flipped so that restoring shows up on both.
            sheet.DisplayPageBreaks = Not sheet.DisplayPageBreaks
        Next

        restorer.RestorePageBreakWorksheets()

        Assert.True(CType(book.Worksheets(1), Excel.Worksheet).DisplayPageBreaks)
        Assert.False(CType(book.Worksheets(2), Excel.Worksheet).DisplayPageBreaks)

        ' A sheet added since: the saved state no longer fits, so no sheet is touched.
        book.Worksheets.Add()
        CType(book.Worksheets(1), Excel.Worksheet).DisplayPageBreaks = True
        CType(book.Worksheets(2), Excel.Worksheet).DisplayPageBreaks = True
        restorer.RestorePageBreakWorksheets()
        ' Sheet 2 was recorded as False but stays True, so with three sheets nothing is restored.
        Assert.True(CType(book.Worksheets(2), Excel.Worksheet).DisplayPageBreaks)
    End Sub

    <Fact>
    Public Sub CameraPicturesAreUnlinkedWhileTheRestorerLivesAndLinkedAgainAfter()
        ' GetTempFileName creates an empty file, used only as the pictures' source and deleted at
        ' the end.
        Dim file = IO.Path.GetTempFileName()
        Dim picture = _sheet.Shapes.AddPicture(file, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue, 0, 0, 10, 10)
        ' Giving the picture a range formula links it to Sheet1!$A$1:$B$2, as a camera picture is.
        picture.DrawingObject.Formula = "Sheet1!$A$1:$B$2"
        Dim unresolved = _sheet.Shapes.AddPicture(file, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue, 0, 20, 10, 10)
        ' This formula names a sheet that does not exist.
        unresolved.DrawingObject.Formula = "NoSuchSheet!$A$1"

        ' While the restorer lives, the resolvable picture's formula is empty and the unresolvable
        ' one keeps its own. End Using disposes the restorer, and the first formula comes back.
        Using New GaldaTro.CameraShapeLinkRestorer()
            Assert.Equal("", CStr(picture.DrawingObject.Formula))
            Assert.Equal("NoSuchSheet!$A$1", CStr(unresolved.DrawingObject.Formula))
        End Using

        Assert.Equal("Sheet1!$A$1:$B$2", CStr(picture.DrawingObject.Formula))
        IO.File.Delete(file)
    End Sub
End Class
