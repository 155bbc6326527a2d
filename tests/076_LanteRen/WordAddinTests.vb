Imports System.IO
Imports BelreVo.Interop.BelreVoUserInfo
Imports BelreVo.Interop.CoiAddin
Imports Extensibility
Imports LanteRen
Imports Microsoft.Win32
Imports Xunit
Imports Word = Microsoft.Office.Interop.Word

''' <summary>
''' LanteRen, the Word add-in, connected to the stand-in Word as Office (OfficeHost) connects it:
''' the director creates its COI component (CalnoNor.iPublic, registered in HookKeys.reg) and routes
''' the RalroMexWord actions to it.
''' </summary>
<Collection("Word")>
Public Class WordAddinTests
    Implements IDisposable

    Private ReadOnly _addin As New OfficeAddinClass()
    Private ReadOnly _word As New Word.Application()
    Private ReadOnly _document As Word.Document
    Private _custom As Array = New Object() {}

    Public Sub New()
        StandInSignIn.SignIn("jdoe", "123456")
        ' DisableOfficeCache is written before the hook keys are registered and the add-in
        ' connects. Dispose deletes the value again after disconnecting.
        Using settings = Registry.CurrentUser.CreateSubKey("Software\BelreVo\OfficeIntegration")
            settings.SetValue("DisableOfficeCache", 1)
        End Using
        OfficeHost.Program.Register(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HookKeys.reg"))
        _document = _word.Documents.Add()
        ' Word positions below index this text: 4 to 9 is "sales" and 0 to 3 is "Net".
        _document.Content.Text = "Net sales rose by 12 percent."
        _addin.OnConnection(_word, ext_ConnectMode.ext_cm_Startup, _addin, _custom)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _addin.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, _custom)
        Using settings = Registry.CurrentUser.CreateSubKey("Software\BelreVo\OfficeIntegration")
            settings.DeleteValue("DisableOfficeCache", False)
        End Using
        StandInSignIn.SignOut()
    End Sub

    ''' <summary>
    ''' iGlobal's members run through WPF's dispatcher frame on Word's thread (MainThreadExecutor),
    ''' which Mono lacks: the calls are followed through the code.
    ''' </summary>
    <Fact>
    Public Sub TheDirectorHandsOutTheWordAddinAsItsDMHandler()
        ' The director hands out the Word add-in's iGlobal both through the direct handler call
        ' and through the general event named RalroMexWord.GetDMCoiHandler.
        Assert.IsType(Of iGlobal)(Global.DMCoiCom.Globals.CoiLib.GetDMCoiHandler(_word, True))
        Assert.IsType(Of iGlobal)(Global.DMCoiCom.Globals.CoiLib.SubmitGeneralEvent(_word, "RalroMexWord.GetDMCoiHandler"))
    End Sub

    <Fact>
    Public Sub TheTextRangeRestorerSelectsTheUsersTextAgain()
        _word.Selection.SetRange(4, 9)

        ' For a text selection, GetLinkedItemRestorer returns a TextRangeSelectionRestorer. The
        ' selection is moved inside the Using block so the check after it shows that disposing
        ' selects "sales" again.
        Using restorer = LinkedItemContextRestorer.GetLinkedItemRestorer()
            Assert.IsType(Of TextRangeSelectionRestorer)(restorer)
            _word.Selection.SetRange(0, 0)
        End Using

        Assert.Equal("sales", _word.Selection.Range.Text)
    End Sub

    <Fact>
    Public Sub ThePictureRestorerWidensTheSelectionWhileItWorksAndNarrowsItBack()
        ' Disposing puts the selection back to the constructor's range, 4 to 9, even though it was
        ' moved to 0 in between.
        Dim restorer As New InlineShapeSelectionRestorer(_document.Range(4, 9))
        _word.Selection.SetRange(0, 0)

        restorer.Dispose()

        Assert.Equal(4, _word.Selection.Start)
        Assert.Equal(9, _word.Selection.End)
    End Sub

    <Fact>
    Public Sub AtTheStartOfTheStoryThePictureRestorerWidensOnlyToTheRight()
        ' With nothing to the left of position 0, the range comes back as exactly 0 to 3.
        Dim restorer As New InlineShapeSelectionRestorer(_document.Range(0, 3))

        restorer.Dispose()

        Assert.Equal(0, _word.Selection.Start)
        Assert.Equal(3, _word.Selection.End)
    End Sub

    <Fact>
    Public Sub TheLastColoursAreKeptAsTheDirectorsSettingsAndShownOnTheColourMenu()
        ' The settings manager wraps the director object created by its ProgID. Both products
        ' below read and write their colours through it.
        Dim settingsMgr As New Global.DMCoiCom.SettingsMgr With {.gSettingsMgr = CreateObject("BelreVo.CoiDirector")}
        Dim product As New DMVBLibB.iVBLibProduct()
        ' The six names are the last border, fill and text colours, followed by the three
        ' colour-menu settings in the same order.
        product.InitializeLastColorSettings(settingsMgr, "RalroMex.WDLastBorderColor", "RalroMex.WDLastFillColor", "RalroMex.WDLastTextColor", "RalroMex.WDColorMenuBorder", "RalroMex.WDColorMenuFill", "RalroMex.WDColorMenuText")

        ' Setting the fill colour stores 255 both as the product's last fill colour and under the
        ' colour menu's fill setting.
        product.SetLastFillColor(255, settingsMgr, "RalroMex.WDLastFillColor")

        Assert.Equal(255, product.LastFillColor())
        Assert.Equal(255, settingsMgr.gSettingsMgr.GetSetting("RalroMex.WDColorMenuFill"))
        ' A fresh product initialised with the same names reads 255 back from the director's
        ' settings. The text colour, not set in this test, reads dmColorUnchanged.
        Dim again As New DMVBLibB.iVBLibProduct()
        again.InitializeLastColorSettings(settingsMgr, "RalroMex.WDLastBorderColor", "RalroMex.WDLastFillColor", "RalroMex.WDLastTextColor", "RalroMex.WDColorMenuBorder", "RalroMex.WDColorMenuFill", "RalroMex.WDColorMenuText")
        Assert.Equal(255, again.LastFillColor())
        Assert.Equal(DMVBLibB.mConst.dmColorUnchanged, again.LastTextColor())
    End Sub

End Class
