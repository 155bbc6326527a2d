' Holds menu captions and setting keys. When menus are created, it hands the last-used border,
' fill and text colour keys to the shared product library.
Option Strict On
Option Explicit On

Imports BelreVo.Interop.CoiDirector
Imports dmConst = DMVBLibB.AtlasConstants
Imports dmUnits = DMVBLibB.AtlasTimeConstants
Imports DMCodeUnits
Imports BrataRex
Imports EvtaTra

Imports System.Drawing
Imports System.Windows.Forms

Friend Module mMenus

#Region " Constants "

    ''' <summary>
    ''' An ampersand marks the following letter as the menu's access key, so "E&amp;xcel" shows the
    ''' x underlined.
    ''' </summary>
    Friend Const gcQuickXLImportCaption = "Import from E&xcel"

    Friend Const gcBuildWordTableCaption = "&Build Table from Excel"
    Friend Const gcImportTableAsPictureCaption = "&Table as Picture"
    Friend Const gcImportTableAsWordTableCaption = "Table as &Word Table"
    Friend Const gcImportTableAsTabbedTableCaption = "Table as Ta&bbed Table"
    Friend Const gcImportChartAsPictureCaption = "C&hart as Picture"
    Friend Const gcImportCellAsTextCaption = "Ce&ll as Text"
    Friend Const gcImportByNameCaption = "Import By &Name..."
    Friend Const gcUpdateCaption = "&Update"
    Friend Const gcViewSourceCaption = "&View Source"

    Friend Const gcToFitPageColumnWidthCaption = "To &Fit Page/Column Width"

    Private Const gcScaleShapeUpCompleteCaption = "RalroMex.ScaleShapeUp.CompleteCaption"
    Private Const gcScaleShapeDownCompleteCaption = "RalroMex.ScaleShapeDown.CompleteCaption"
    Private Const gcScaleShapeUpShortcutText = "RalroMex.ScaleShapeUp.ShortcutText"
    Private Const gcScaleShapeDownShortcutText = "RalroMex.ScaleShapeDown.ShortcutText"

#End Region

    Private gColors As Collection

    Friend Sub CreateDMMenus()
        SetLastColorSettings()
    End Sub

    Private Sub SetLastColorSettings()
      ' Needs mDOM.oDMVBLib and mDOM.SettingsMgr set first, and CType throws if SettingsMgr holds
      ' another type. The three last-colour keys are the same ones mPL's SetLastBorderColor,
      ' SetLastFillColor and SetLastTextColor pass, so both sides address the same stored values.
      mDOM.oDMVBLib.iProduct.InitializeLastColorSettings(CType(mDOM.SettingsMgr, Global.DMCoiCom.SettingsMgr), "RalroMex.WDLastBorderColor", "RalroMex.WDLastFillColor", "RalroMex.WDLastTextColor", "RalroMex.WDColorMenuBorder", "RalroMex.WDColorMenuFill", "RalroMex.WDColorMenuText")
    End Sub

End Module
