Imports System.IO
Imports BelreVo.Interop.BelreVoUserInfo
Imports BelreVo.Interop.CoiAddin
Imports BelreVo.Interop.CoiDirector
Imports Extensibility
Imports Microsoft.Win32
Imports Xunit
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' RensaLor's dispatcher in the stand-in Excel, connected as Office (OfficeHost) connects the
''' add-in: the director creates its COI component (RensaLor.Dispatcher, registered in HookKeys.reg),
''' which loads the products, and routes the RalroMexExcel actions to it. Every step runs on Excel's
''' thread. The settings are the defaults installed beside the program (named in the user's
''' OnlineComponents.ini): the settings server does not run.
''' </summary>
Public Class DispatcherTests
    Implements IClassFixture(Of ExcelThread), IDisposable

    ''' <summary>
    ''' One ExcelThread is shared by the class fixture; every Excel and COM call goes through its
    ''' Run so it executes on that STA thread.
    ''' </summary>
    Private ReadOnly _thread As ExcelThread
    Private ReadOnly _addin As New OfficeAddinClass()
    Private _excel As Excel.Application
    Private _sheet As Excel.Worksheet
    ''' <summary>
    ''' The empty custom array passed to both OnConnection and OnDisconnection.
    ''' </summary>
    Private _custom As Array = New Object() {}
    ''' <summary>
    ''' A fresh GUID-named temporary folder per instance keeps each test's settings and logs apart;
    ''' Dispose deletes it recursively.
    ''' </summary>
    Private ReadOnly _dataFolder As String = Path.Combine(Path.GetTempPath(), "RensaLor.Tests." & Guid.NewGuid().ToString("N"))

    Public Sub New(thread As ExcelThread)
        _thread = thread
        ' The steps run in this order: sign in, write the ini, point the registry at the folder,
        ' turn off the Office cache, and register the hook keys. Only then is Excel created and
        ' the add-in connected, since connecting starts the director and dispatcher.
        _thread.Run(Sub()
                        StandInSignIn.SignIn("jdoe", "123456")
                        Directory.CreateDirectory(_dataFolder)
                        ' A single section whose PATH names the default settings file relative to
                        ' the program, as the class comment describes.
                        File.WriteAllLines(Path.Combine(_dataFolder, "OnlineComponents.ini"), {"[83A4CDF8-30C2-44E7-82A9-2F0E078CD468]", "PATH=RalroMexDefaultSettings.json"})
                        ' Registry.SetValue with a full key path creates the key when it is
                        ' missing.
                        Registry.SetValue("HKEY_CURRENT_USER\Software\BelreVo\FileLocations", "BelreVoDir", _dataFolder)
                        Using settings = Registry.CurrentUser.CreateSubKey("Software\BelreVo\OfficeIntegration")
                            settings.SetValue("DisableOfficeCache", 1)
                        End Using
                        OfficeHost.Program.Register(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HookKeys.reg"))
                        _excel = New Excel.Application()
                        _excel.Workbooks.Add()
                        _sheet = CType(_excel.ActiveSheet, Excel.Worksheet)
                        ' ext_cm_Startup connects the add-in as Excel would at startup.
                        _addin.OnConnection(_excel, ext_ConnectMode.ext_cm_Startup, _addin, _custom)
                    End Sub)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _thread.Run(Sub()
                        ' Disconnecting comes first while Excel and the settings still exist.
                        ' DeleteValue with False then ignores values already gone.
                        _addin.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, _custom)
                        Using settings = Registry.CurrentUser.CreateSubKey("Software\BelreVo\OfficeIntegration")
                            settings.DeleteValue("DisableOfficeCache", False)
                        End Using
                        StandInSignIn.SignOut()
                        Using locations = Registry.CurrentUser.CreateSubKey("Software\BelreVo\FileLocations")
                            locations.DeleteValue("BelreVoDir", False)
                        End Using
                        Directory.Delete(_dataFolder, True)
                    End Sub)
    End Sub

    ''' <summary>An action posted to the director as a ribbon click posts it (with its button's tag).</summary>
    Private Function Post(vActionID As String, Optional vTag As String = Nothing) As Object
        Dim lEvent As ICoiEvent = CType(CreateObject("CoiEvent.CoiEventImpl"), ICoiEvent)
        ' BUTTON_TAG is set only when a tag is given; RunToolPackMacro takes its macro number from
        ' it.
        If vTag IsNot Nothing Then lEvent.SetProperty("BUTTON_TAG", vTag)
        ' The event's return value is the action's answer, which several tests assert on.
        Return DMCoiCom.Globals.CoiLib.SubmitGeneralEvent(_excel, vActionID, lEvent)
    End Function

    <Fact>
    Public Sub TheDirectorInExcelStartsTheDispatcherAsItsDMHandler()
        _thread.Run(Sub()
                        Dim handler = DMCoiCom.Globals.CoiLib.GetDMCoiHandler(_excel, True)
                        Assert.IsType(Of Dispatcher)(handler)
                        ' The action returns the very same handler object as the direct
                        ' GetDMCoiHandler lookup.
                        Assert.Same(handler, Post("RalroMexExcel.GetDMCoiHandler"))
                    End Sub)
    End Sub

    <Fact>
    Public Sub AToolPackCommandSumsThePartsAndItsTagRunsTheToolPackMacroOfThatNumber()
        _thread.Run(Sub()
                        _sheet.Range("B2:C2").Value = 10
                        _sheet.Range("B3:C3").Value = 30
                        _sheet.Range("B2:C3").Select()

                        ' Sums go two rows below the 2×2 selection, in row 5, one formula per
                        ' column.
                        Post("RalroMexExcel.SummarizeSumParts")
                        Assert.Equal("=SUM(B2:B3)", CStr(_sheet.Range("B5").Formula))
                        Assert.Equal("=SUM(C2:C3)", CStr(_sheet.Range("C5").Formula))

                        Post("RalroMexExcel.RunToolPackMacro", "8")
                        ' Macro 8 then writes each cell's share of its column total as a block
                        ' from B5. B5 refers to B2 and C6 refers to C3, with absolute rows in the
                        ' SUM.
                        Assert.Equal("=B2/SUM(B$2:B$3)", CStr(_sheet.Range("B5").Formula))
                        Assert.Equal("=C3/SUM(C$2:C$3)", CStr(_sheet.Range("C6").Formula))
                    End Sub)
    End Sub

    <Fact>
    Public Sub AFastTrackCommandTogglesTheSignOfTheSelection()
        _thread.Run(Sub()
                        _sheet.Range("A1").Value = 5
                        _sheet.Range("A1").Select()

                        Post("RalroMexExcel.ToggleSign")

                        ' The value 5 becomes -5.
                        Assert.Equal(-5.0, CDbl(_sheet.Range("A1").Value))
                    End Sub)
    End Sub

    <Fact>
    Public Sub AutoColorOfTheSelectionColoursNumbersFormulasAndLinksAsTheSettingsSay()
        _thread.Run(Sub()
                        ' The added sheet gives A4 a reference to another sheet. _sheet is
                        ' reactivated so the selection lands on it.
                        Dim other = CType(_excel.ActiveWorkbook.Worksheets.Add(), Excel.Worksheet)
                        other.Range("A1").Value = 7
                        _sheet.Activate()
                        _sheet.Range("A1").Value = 5
                        _sheet.Range("A2").Formula = "=A1*2"
                        _sheet.Range("A3").Formula = "=A1"
                        _sheet.Range("A4").Formula = "=" & other.Name & "!A1"
                        _sheet.Range("A1:A4").Select()
                        ' Only the formula and sheet link colours are set here, and the Finally
                        ' block deletes them; the other two colours keep their defaults.
                        Using settings = Registry.CurrentUser.CreateSubKey("Software\BelreVo\RalroMex\AutoColor")
                            settings.SetValue("FormulaColor", "32768")
                            settings.SetValue("WksLinkColor", "8388736")
                        End Using
                        Try
                            Post("RalroMexExcel.AutoColorSelection")
                        Finally
                            Registry.CurrentUser.DeleteSubKeyTree("Software\BelreVo\RalroMex\AutoColor", False)
                        End Try

                        ' A number takes the input colour, a formula of a reference and a number the partial input
                        ' colour (their defaults: blue, red); a formula of references the formula colour, a link to
                        ' another sheet the sheet link colour (as set).
                        Assert.Equal({16711680.0, 255.0, 32768.0, 8388736.0}, {1, 2, 3, 4}.Select(Function(row) CDbl(_sheet.Range("A" & row).Font.Color)))
                    End Sub)
    End Sub

    <Fact>
    Public Sub QuickDivideAndMultiplyUseTheSettingsValueWhenTheSettingsAreNotLoadedYet()
        _thread.Run(Sub()
                        ' Clearing UserSettings forces the commands onto their fallback. Dividing
                        ' 50 gives 5 and multiplying gives 50 again, so the factor is 10 both
                        ' ways.
                        TalviDex.mDOM.UserSettings = Nothing
                        _sheet.Range("A1").Value = 50
                        _sheet.Range("A1").Select()

                        Post("RalroMexExcel.QuickDivide")
                        Assert.Equal(5.0, CDbl(_sheet.Range("A1").Value))

                        Post("RalroMexExcel.QuickMultiply")
                        Assert.Equal(50.0, CDbl(_sheet.Range("A1").Value))
                    End Sub)
    End Sub

    <Fact>
    Public Sub TheIndentToggleStepsTheSelectionToItsNextIndent()
        _thread.Run(Sub()
                        ' The toggle steps through 0, 2 and 4, listed both as settings and as the
                        ' indents looked for.
                        TalviDex.mDOM.UserSettings = New TalviDex.cUserSettings With {.IndentToggle = New TalviDex.cLongToggle()}
                        For Each lIndent In {0, 2, 4}
                            TalviDex.mDOM.UserSettings.IndentToggle.Settings.Add(lIndent)
                            TalviDex.mDOM.UserSettings.IndentToggle.LookFors.Add(lIndent)
                        Next
                        _sheet.Range("A1:A2").Value = 5
                        _sheet.Range("A1:A2").Select()

                        Post("RalroMexExcel.ApplyIndentToggle")
                        ' From indent 0 both cells step to 2 while the values stay; the second
                        ' apply takes A1 from 2 to 4.
                        Assert.Equal(2, CInt(_sheet.Range("A2").IndentLevel))
                        Assert.Equal(5.0, CDbl(_sheet.Range("A1").Value))

                        Post("RalroMexExcel.ApplyIndentToggle")
                        Assert.Equal(4, CInt(_sheet.Range("A1").IndentLevel))
                    End Sub)
    End Sub

    <Fact>
    Public Sub LaunchingTheWorkstationReachesItThroughItsApiAndLogsOneThatDoesNotRun()
        Dim program = Path.Combine(_dataFolder, "fendemex32")
        ' A copy of sleep under the name fendemex32 gives a process, run for 600 seconds, that is
        ' alive during the second launch.
        File.Copy("/bin/sleep", program)
        _thread.Run(Sub()
                        Dim log = Path.Combine(_dataFolder, "Logs", "Atlas.log")
                        Post("RalroMexExcel.LaunchBelreVo")
                        ' With no such process running, the launch logs this line to
                        ' Logs\Atlas.log in the data folder.
                        Assert.Contains("LaunchBelreVo: The workstation is not running", File.ReadAllText(log))

                        Using workstation = Process.Start(New ProcessStartInfo(program, "600") With {.UseShellExecute = False})
                            ' The log is deleted first so only the second launch's entries are
                            ' checked; the log may not exist afterwards.
                            File.Delete(log)
                            Post("RalroMexExcel.LaunchBelreVo")
                            workstation.Kill()
                            workstation.WaitForExit()
                        End Using
                        Assert.DoesNotContain("The workstation is not running", If(File.Exists(log), File.ReadAllText(log), ""))
                    End Sub)
    End Sub

    <Fact>
    Public Sub APresLinkCheckAnswersThroughTheEventsReturnValue()
        _thread.Run(Sub()
                        _sheet.Range("A1:C1").Select()
                        ' A one-row selection A1:C1 is expected to be answered with the
                        ' dmLocateSingleRowSel constant through the event's return value.
                        Assert.Equal(New DMVBLibB.iVBLibConst2().dmLocateSingleRowSel, Post("RalroMexExcel.TestImportTableAsPptTable"))
                    End Sub)
    End Sub

    <Fact>
    Public Sub TheColourMenuIsPublishedAndItsToggleFlipsTheBlackFontsSetting()
        _thread.Run(Sub()
                        Dim director = CType(CreateObject("BelreVo.CoiDirector"), ICoiDirectorInternal)
                        Post("RalroMexExcel.UpdateColorSettingsExcelDynamicMenu")
                        ' Publishing the menu stores its content as a director setting, which must
                        ' name the toggle action.
                        Assert.Contains("RalroMexExcel.ToggleBlackFontsSetting", CStr(director.GetSetting("RalroMex.UpdateColorSettingsExcelDynamicMenu")))
                        Dim before = CBool(director.GetSetting("RalroMex.PPTBlackFont"))

                        Post("RalroMexExcel.ToggleBlackFontsSetting")

                        Assert.NotEqual(before, CBool(director.GetSetting("RalroMex.PPTBlackFont")))
                    End Sub)
    End Sub

    <Fact>
    Public Sub TheToolPackToolbarToggleHidesAndShowsItsRibbonGroup()
        _thread.Run(Sub()
                        Dim director = CType(CreateObject("BelreVo.CoiDirector"), ICoiDirectorInternal)
                        ' The group is assumed visible at the start: the first toggle hides it and
                        ' the second shows it again.
                        Post("RalroMexExcel.ToggleToolPackToolbar")
                        Assert.False(CBool(director.GetSetting("RalroMex.ToolPack.Visible")))

                        Post("RalroMexExcel.ToggleToolPackToolbar")
                        Assert.True(CBool(director.GetSetting("RalroMex.ToolPack.Visible")))
                    End Sub)
    End Sub

    <Fact>
    Public Sub AnXLinkFillCopiesTheFirstRowDown()
        _thread.Run(Sub()
                        _sheet.Range("A1").Value = 7
                        _sheet.Range("A1:A3").Select()

                        ' With A1:A3 selected, A1's value is copied down to the rows below.
                        Post("RalroMexExcel.DMFillDown")

                        Assert.Equal(7.0, CDbl(_sheet.Range("A3").Value))
                    End Sub)
    End Sub

    <Fact>
    Public Sub ACommandCalledWithoutTheArgumentItTakesAnswersNothingAndLeavesTheDispatcherRunning()
        _thread.Run(Sub()
                        ' Without a BUTTON_TAG the macro command answers Nothing, and the next
                        ' post shows the dispatcher still handling actions.
                        Assert.Null(Post("RalroMexExcel.RunToolPackMacro"))
                        Assert.IsType(Of Dispatcher)(Post("RalroMexExcel.GetDMCoiHandler"))
                    End Sub)
    End Sub

End Class
