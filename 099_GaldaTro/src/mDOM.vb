Imports System.Runtime.InteropServices.Marshal
Imports System.Windows.Forms.Keys
Imports Microsoft.Office.Interop
Imports BelreVo.Utilities.Office
Imports BelreVo.Utilities.Office.Excel
Imports BelreVo.Interop.CoiDirector
Imports EvtaTra
Imports EvtaTra.Constants
Imports EvtaTra.Utilities
Imports DMVBLibB
Imports DMUtilities

Module mDOM

#Region " Variables "
    Public XLLibProducts As Collection, AutoColorMenuBtns As Collection
    Public BlackFontsProduct As iVBLibProduct, AutoColorProduct As iVBLibProduct, UndoRedoProduct As iVBLibProduct

#Region " Application Object "
    Private _HostApp As Excel.Application
    ''' <summary>
    ''' This is the shared host application, read by iWorksheet, PageBreakRestorer and
    ''' ApplyAppSetting. Only ApplyAppSetting checks it for Nothing, so set it first.
    ''' </summary>
    Public Property HostApp() As Excel.Application
        Get
            Return _HostApp
        End Get
        Set(ByVal value As Excel.Application)
            _HostApp = value
        End Set
    End Property
#End Region
#End Region

#Region " Macro Library Modules "
    Public oDMVBLib As diDMVBLib
    Public oDMDMSLib As DMLinkLib.diDMDMSLib
    Public oChartXL As iChartXL
    Public oChartXL2 As iChartXL2
    Public oRange2 As iRange2
    Public oControl As iControl
    Public oFormula As iFormula
    Public oIntlXL As iIntlXL
    Public oMenu As iMenu
    Public oRange As iRange
    Public oStyle As iStyle
    Public oUndoRedo As iUndoRedo
    Public oAutoColor As iAutoColor
    Public oBlackFonts As BlackFontsSettings
    Public oWorkbook As iWorkbook
    Public oWorkbook2 As iWorkbook2
    Public oWorksheet As iWorksheet
    Public oWorksheet2 As iWorksheet2
    Public oSafeXLCalls As SafeXLCalls

    ''' <summary>
    ''' VB Collections, indexed from 1.
    ''' </summary>
    Public UndoStack As Collection, RedoStack As Collection
#End Region

#Region " Settings Manager "
    Private _settingsMgr As DMCoiCom.SettingsMgr
    ''' <summary>
    ''' Fails fast with ApplicationException when read before being set, instead of returning
    ''' Nothing.
    ''' </summary>
    Public Property SettingsMgr() As DMCoiCom.SettingsMgr
        Get
            If _settingsMgr Is Nothing Then Throw New ApplicationException("Settings Manager in XLLib has not been initialized")
            Return _settingsMgr
        End Get
        Set(ByVal value As DMCoiCom.SettingsMgr)
            _settingsMgr = value
        End Set
    End Property
#End Region

#Region " Library objects made on first use "
    Private _dmCoiCom As DMCoiCom.DMCoiLib
    ''' <summary>
    ''' The COI library that hands the library's events to the director.
    ''' </summary>
    Public ReadOnly Property DMCoiCom As DMCoiCom.DMCoiLib
        Get
            If _dmCoiCom Is Nothing Then _dmCoiCom = New DMCoiCom.DMCoiLib
            Return _dmCoiCom
        End Get
    End Property
#End Region

#Region " Pictures "
    ''' <summary>
    ''' The machine's default for black fonts in pictures (HKLM), False when none is set.
    ''' </summary>
    Public ReadOnly Property BlackFontsMAC As Boolean
        Get
            Return oDMVBLib.iString.ConvertToBool(BlackFontsProduct.DMProductGetRegKeyValueStr(dmRegBlackFontsMAC, False, "", iWinAPI.HKEY_LOCAL_MACHINE))
        End Get
    End Property

    ''' <summary>
    ''' Whether pictures of charts (groups) are taken on the image writer printer, for their
    ''' printer appearance.
    ''' </summary>
    Public Function ChartsImgWriter() As Boolean
        Return oDMVBLib.iString.ConvertToBool(oDMVBLib.iProduct.DMProductGetRegKeyValueStr(dmRegChartsImgWriter, False, oDMVBLib.iConst.dmProductCodeNamesPresLinkXL, iWinAPI.HKEY_CURRENT_USER))
    End Function

    Public Function GroupsImgWriter() As Boolean
        Return oDMVBLib.iString.ConvertToBool(oDMVBLib.iProduct.DMProductGetRegKeyValueStr(dmRegGroupsImgWriter, False, oDMVBLib.iConst.dmProductCodeNamesPresLinkXL, iWinAPI.HKEY_CURRENT_USER))
    End Function

    ''' <summary>
    ''' Empties the clipboard, so what a copy leaves there is its own.
    ''' </summary>
    Public Sub ClearoutClipboard()
        Try
            System.Windows.Forms.Clipboard.Clear()
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Copies a picture of a range, chart or shape to the clipboard (CopyPicture): with the
    ''' printer's appearance on the image writer printer when vUseImgWriter; when that copy
    ''' fails, once more with vFallbackAppearance. False when no copy was made.
    ''' </summary>
    Public Function CopyPictureAvoidError(vObject As Object, vAppearance As Excel.XlPictureAppearance, vFormat As Excel.XlCopyPictureFormat, vFallbackAppearance As Excel.XlPictureAppearance, vUseImgWriter As Boolean) As Boolean
        If vUseImgWriter Then SwitchPrinterIfNeeded()
        Try
            vObject.CopyPicture(vAppearance, vFormat)
            Return True
        Catch ex As Exception
            Logger.LogWarning($"CopyPicture as {vAppearance} failed, trying {vFallbackAppearance}: {ex.Message}")
            Try
                vObject.CopyPicture(vFallbackAppearance, vFormat)
                Return True
            Catch ex2 As Exception
                Logger.LogError(ex2)
                Return False
            End Try
        Finally
            If vUseImgWriter Then RestorePrinterIfNeeded()
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Excel's OnEntry macro (DMOnEntry_NET) after the user entered cells: AutoColor colours them.
    ''' </summary>
    Private Sub DMOnEntryImpl()
        Dim entered = TryCast(HostApp?.Selection, Excel.Range)
        If entered Is Nothing Then Return
        If oAutoColor Is Nothing Then oAutoColor = New iAutoColor
        oAutoColor.AutoColorOnEntry(entered)
    End Sub

    Public IsDmsLibInitialized As Boolean
    Public TriedDMS As Boolean

    Public Sub DMOnEntry()
        DMOnEntryImpl()
    End Sub

    Public XLLibLoaded As Boolean

    Public bCtrlEnter As Boolean, bCtrlShiftEnter As Boolean
    Public bCancel As Boolean

#Region " FDS Formula Assignment "
    Private Sub SetFormulaNotifyFds(targetRange As Excel.Range, originalCalculationMode As Excel.XlCalculation, formula As RangeFormula)
        ' Using disposes the disabler even when the assignment throws.
        Using New FdsFormulaRecalcDisabler(originalCalculationMode, targetRange)
            targetRange.AssignRangeFormula(formula)
        End Using
    End Sub

    Public Function IsObjectOfTypeRange(ByVal vObj As Object) As Boolean
        ' Compares the COM type name, so it also works on late-bound objects; Nothing gives
        ' "Nothing" and so False.
        Return (TypeName(vObj) = "Range")
    End Function
#End Region

End Module
