' Holds the state and control references for a settings window built on
' DMVBLibB.ValidSettingCompatibleWindow: a public Cancelled flag, a private events switch, a
' read-only view model reference, and a long run of Friend WithEvents fields for the window's
' controls. The fields are grouped in declaration order by area: General, Pictures and Word Tables
' tab items, with further tab controls declared under Pictures, Word Tables and its AutoFormat
' item. Group boxes and stack panels sit between the tabs and the check boxes, radio buttons,
' combo boxes, text boxes and spinner that carry individual settings. Every control field is
' WithEvents, so any Handles clause on the class binds to whatever control the field holds and
' follows it when the field is reassigned. Option Strict Off allows implicit narrowing conversions
' and late-bound calls, so type mismatches in this class show up at run time rather than at
' compile time.
Option Strict Off
Option Explicit On

Imports System.Windows
Imports EvtaTra.UIControls.VBCompatibleControls
Imports EvtaTra.UI
Imports System.ComponentModel
Imports BelreVo.Office.Productivity.WordTablesLinkingSettings

Partial Public Class fUserSettings
    Inherits DMVBLibB.ValidSettingCompatibleWindow

    ''' <summary>
    ''' Public, so code outside the class can read or set it; as a Boolean field with no initialiser
    ''' it starts at False for each new instance of the window.
    ''' </summary>
    Public Cancelled As Boolean
    ''' <summary>
    ''' Instance field with no initialiser, so each window starts with it False; being Private, only
    ''' members of this class can change it.
    ''' </summary>
    Private bEventsOn As Boolean
    ''' <summary>
    ''' ReadOnly allows assignment only in this declaration or in a constructor of this class; after
    ''' construction the reference cannot be replaced, though the object it refers to can still
    ''' change through its own members.
    ''' </summary>
    Private ReadOnly _viewModel As VBA_Forms.UserSettingsViewModel

    ''' <summary>
    ''' Typed as LanteRen.fUserSettings, the same name as this class, and declared WithEvents, so
    ''' Handles clauses naming it react to events of whichever instance is stored here; like every
    ''' field below, it is Nothing until assigned.
    ''' </summary>
    Friend WithEvents QAwndPresentationLinkingFormattingUserSettings As LanteRen.fUserSettings
    ''' <summary>
    ''' A plain WPF Grid; WithEvents lets handlers attach to its events through Handles clauses even
    ''' though it holds no setting value.
    ''' </summary>
    Friend WithEvents LayoutRoot As System.Windows.Controls.Grid
    ''' <summary>
    ''' First of four CompatibleTabControl fields; tab items at this level carry the QAtab prefix,
    ''' while tab items declared under the nested tab controls use the QAntab prefix.
    ''' </summary>
    Friend WithEvents QAmpgGeneral As EvtaTra.UIControls.VBCompatibleControls.CompatibleTabControl
    Friend WithEvents QAtabGeneral As EvtaTra.UIControls.VBCompatibleControls.CompatibleTabItem
    Friend WithEvents GeneralTab As System.Windows.Controls.StackPanel
    ''' <summary>
    ''' Declared before two caption-and-colour label pairs, each a plain label followed by a QAlbl
    ''' label, and the left-edge check box.
    ''' </summary>
    Friend WithEvents fmHighlight As EvtaTra.UIControls.VBCompatibleControls.CompatibleGroupBox
    Friend WithEvents lblLinkHighlightLabel As EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel
    Friend WithEvents QAlblLinkHighlightColor As EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel
    Friend WithEvents lblActiveGraphFieldHighLightLabel As EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel
    Friend WithEvents QAlblActiveGraphFieldHighLightColor As EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel
    Friend WithEvents QAchkboxLeftEdge As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    ''' <summary>
    ''' Followed in declaration order by the exhibit-info caption, a horizontal stack panel, three
    ''' radio buttons and a settings button.
    ''' </summary>
    Friend WithEvents frmImport As EvtaTra.UIControls.VBCompatibleControls.CompatibleGroupBox
    Friend WithEvents stpVertical_Copy2 As System.Windows.Controls.StackPanel
    Friend WithEvents lblInsertExhibitInfo As EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel
    Friend WithEvents stpHorizontal_Copy2 As System.Windows.Controls.StackPanel
    ''' <summary>
    ''' Always, Never and Prompt are three radio buttons sharing the InsertExhibitInfo stem, each
    ''' with its own field and its own event binding.
    ''' </summary>
    Friend WithEvents QArbtnInsertExhibitInfoAlways As EvtaTra.UIControls.VBCompatibleControls.CompatibleRadioButton
    Friend WithEvents QArbtnInsertExhibitInfoNever As EvtaTra.UIControls.VBCompatibleControls.CompatibleRadioButton
    Friend WithEvents QArbtnInsertExhibitInfoPrompt As EvtaTra.UIControls.VBCompatibleControls.CompatibleRadioButton
    Friend WithEvents QAbtnExhibitSettings As EvtaTra.UIControls.VBCompatibleControls.CompatibleButton
    Friend WithEvents fmCleanUpDocProps As EvtaTra.UIControls.VBCompatibleControls.CompatibleGroupBox
    Friend WithEvents stpHorizontal_Copy3 As System.Windows.Controls.StackPanel
    Friend WithEvents QAchkboxCleanUpLinkInfoOnSave As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    ''' <summary>
    ''' The _A suffixes in this class are not in declaration order: A7 appears here, before A1, A2,
    ''' A5 and A6 on the Pictures controls, so treat them as identifiers rather than positions.
    ''' </summary>
    Friend WithEvents QAbtnCleanDocs_A7 As EvtaTra.UIControls.VBCompatibleControls.CompatibleButton
    Friend WithEvents QAchkboxKeepWithNext As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    Friend WithEvents QAchkboxAdmin As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    ''' <summary>
    ''' One defaults button is declared per top-level tab among these fields: QAbtnDefaultsGeneral
    ''' for General and QAbtnDefaultsPictures, last in the Pictures resize group.
    ''' </summary>
    Friend WithEvents QAbtnDefaultsGeneral As EvtaTra.UIControls.VBCompatibleControls.CompatibleButton
    ''' <summary>
    ''' Second QAtab item; every control down to QAbtnDefaultsPictures is declared after it,
    ''' including the QAmpgPictures tab control with its General and Resize items.
    ''' </summary>
    Friend WithEvents QAtabPictures As EvtaTra.UIControls.VBCompatibleControls.CompatibleTabItem
    Friend WithEvents stpVertical As System.Windows.Controls.StackPanel
    Friend WithEvents QAmpgPictures As EvtaTra.UIControls.VBCompatibleControls.CompatibleTabControl
    Friend WithEvents QAntabPicturesGeneral As EvtaTra.UIControls.VBCompatibleControls.CompatibleTabItem
    Friend WithEvents PicturesGeneralTab As System.Windows.Controls.StackPanel
    Friend WithEvents stpHorizontal_Copy4 As System.Windows.Controls.StackPanel
    ''' <summary>
    ''' Font colour, back colour and border colour each get a stack panel holding a check box and a
    ''' QAlbl label; only the font colour row also declares a selector control.
    ''' </summary>
    Friend WithEvents QAchkboxColor_A1 As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    Friend WithEvents QAlblFontColor As EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel
    ''' <summary>
    ''' Typed as DMLinkLib.ExceptionColorsSelector, from a different library than the EvtaTra
    ''' controls around it, so its events and members come from that type.
    ''' </summary>
    Friend WithEvents QAexceptionColorSelector As DMLinkLib.ExceptionColorsSelector
    Friend WithEvents stpHorizontal_Copy5 As System.Windows.Controls.StackPanel
    Friend WithEvents QAchkboxBackColor As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    Friend WithEvents QAlblBackColor As EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel
    Friend WithEvents stpHorizontal_Copy6 As System.Windows.Controls.StackPanel
    Friend WithEvents QAchkboxBorderColor As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    Friend WithEvents QAlblBorderColor As EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel
    Friend WithEvents QAchkboxRemOSBorder_A2 As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    Friend WithEvents QAchkboxOKBitmap_A5 As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    ''' <summary>
    ''' Groups four printer check boxes, two named XLPrinter and two named VirtualPrinter, each
    ''' declared as its own WithEvents field.
    ''' </summary>
    Friend WithEvents PrintersGroupBox As EvtaTra.UIControls.VBCompatibleControls.CompatibleGroupBox
    Friend WithEvents QAchkboxXLPrinter As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    Friend WithEvents QAchkboxXLPrinterCharts As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    Friend WithEvents QAchkboxXLTableVirtualPrinter As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    Friend WithEvents QAchkboxXLChartVirtualPrinter As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    Friend WithEvents fmScaleShape As EvtaTra.UIControls.VBCompatibleControls.CompatibleGroupBox
    Friend WithEvents stpVertical_Copy3 As System.Windows.Controls.StackPanel
    Friend WithEvents stpHorizontal_Copy8 As System.Windows.Controls.StackPanel
    Friend WithEvents lblScaleInterval As EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel
    ''' <summary>
    ''' A text box and a spinner are declared side by side for the scale interval, giving two
    ''' controls that can each carry the same value.
    ''' </summary>
    Friend WithEvents QAtxtScaleInterval As EvtaTra.UIControls.VBCompatibleControls.CompatibleTextBox
    Friend WithEvents QAspnScaleInterval As EvtaTra.UIControls.VBCompatibleControls.CompatibleSpinner
    ''' <summary>
    ''' Declared after the scale-interval group and holding the scale-up and page-constraint check
    ''' boxes, the latter carrying suffix A6.
    ''' </summary>
    Friend WithEvents fmScaleToFit As EvtaTra.UIControls.VBCompatibleControls.CompatibleGroupBox
    Friend WithEvents stpHorizontal_Copy9 As System.Windows.Controls.StackPanel
    Friend WithEvents QAchkboxScaleUpToFit As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    Friend WithEvents QAchkboxPageConstrains_A6 As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    ''' <summary>
    ''' Resize tab item: the lblXLRange, lblXLChart and lblPPT headers and the lblImport, lblEdit
    ''' and lblUpdate row labels bracket a three-by-three set of combo boxes, each paired with a
    ''' crop check box.
    ''' </summary>
    Friend WithEvents QAntabPicturesResize As EvtaTra.UIControls.VBCompatibleControls.CompatibleTabItem
    Friend WithEvents PicturesResizeTab As System.Windows.Controls.StackPanel
    Friend WithEvents lblResizeCaption As EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel
    Friend WithEvents lblSource As EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel
    Friend WithEvents lblXLRange As EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel
    Friend WithEvents lblXLChart As EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel
    Friend WithEvents lblPPT As EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel
    Friend WithEvents lblImport As EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel
    ''' <summary>
    ''' C1 to C9 step through the Import, Edit and Update rows in XLS, XLC, PPT order, so the suffix
    ''' is (row - 1) * 3 + column; for example Edit is row 2 and XLC is column 2, giving C5 on
    ''' QAcmbEditXLC_C5.
    ''' </summary>
    Friend WithEvents QAcmbImportXLS_C1 As EvtaTra.UIControls.VBCompatibleControls.CompatibleComboBox
    Friend WithEvents QAcmbImportXLC_C2 As EvtaTra.UIControls.VBCompatibleControls.CompatibleComboBox
    Friend WithEvents QAcmbImportPPT_C3 As EvtaTra.UIControls.VBCompatibleControls.CompatibleComboBox
    ''' <summary>
    ''' Crop check boxes reuse that order from C10 to C18, each nine above its combo box:
    ''' QAcmbImportXLS_C1 pairs with C10, and QAcmbEditXLC_C5 pairs with QAchkboxCropEditXLC_C14.
    ''' </summary>
    Friend WithEvents QAchkboxCropImportXLS_C10 As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    Friend WithEvents QAchkboxCropImportXLC_C11 As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    Friend WithEvents QAchkboxCropImportPPT_C12 As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    Friend WithEvents lblEdit As EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel
    Friend WithEvents QAcmbEditXLS_C4 As EvtaTra.UIControls.VBCompatibleControls.CompatibleComboBox
    Friend WithEvents QAcmbEditXLC_C5 As EvtaTra.UIControls.VBCompatibleControls.CompatibleComboBox
    Friend WithEvents QAcmbEditPPT_C6 As EvtaTra.UIControls.VBCompatibleControls.CompatibleComboBox
    Friend WithEvents QAchkboxCropEditXLS_C13 As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    Friend WithEvents QAchkboxCropEditXLC_C14 As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    Friend WithEvents QAchkboxCropEditPPT_C15 As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    Friend WithEvents lblUpdate As EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel
    Friend WithEvents QAcmbUpdateXLS_C7 As EvtaTra.UIControls.VBCompatibleControls.CompatibleComboBox
    Friend WithEvents QAcmbUpdateXLC_C8 As EvtaTra.UIControls.VBCompatibleControls.CompatibleComboBox
    Friend WithEvents QAcmbUpdatePPT_C9 As EvtaTra.UIControls.VBCompatibleControls.CompatibleComboBox
    Friend WithEvents QAchkboxCropUpdateXLS_C16 As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    Friend WithEvents QAchkboxCropUpdateXLC_C17 As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    Friend WithEvents QAchkboxCropUpdatePPT_C18 As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    ''' <summary>
    ''' Declared after all eighteen C-suffixed controls and carrying no suffix, so it stands apart
    ''' from the Import, Edit and Update set.
    ''' </summary>
    Friend WithEvents QAchkboxResizeBySizeWidthOnly As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    ''' <summary>
    ''' A plain WPF TextBlock rather than a CompatibleLabel, like Label43, Label46, Label47 and
    ''' Label59, so it exposes the standard TextBlock members.
    ''' </summary>
    Friend WithEvents lblSizeNote As System.Windows.Controls.TextBlock
    Friend WithEvents QAbtnDefaultsPictures As EvtaTra.UIControls.VBCompatibleControls.CompatibleButton
    ''' <summary>
    ''' Third QAtab item; QAmpgWordTables below it has four QAntab items: General, InitialImport,
    ''' NewTables and AutoFormat.
    ''' </summary>
    Friend WithEvents QAtabWordTables As EvtaTra.UIControls.VBCompatibleControls.CompatibleTabItem
    Friend WithEvents stpHorizontal_Copy38 As System.Windows.Controls.StackPanel
    Friend WithEvents QAmpgWordTables As EvtaTra.UIControls.VBCompatibleControls.CompatibleTabControl
    Friend WithEvents QAntabWordTablesGeneral As EvtaTra.UIControls.VBCompatibleControls.CompatibleTabItem
    Friend WithEvents WordTablesGeneral As System.Windows.Controls.StackPanel
    ''' <summary>
    ''' B suffixes rise from B2 here through B16 on the blank-columns check box, in declaration
    ''' order and without gaps, across the General, Initial Import and New Tables items.
    ''' </summary>
    Friend WithEvents QAchkboxStripSpaces_B2 As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    ''' <summary>
    ''' Frame12 holds the two merge check boxes, B3 and B4, on a vertical stack panel.
    ''' </summary>
    Friend WithEvents Frame12 As EvtaTra.UIControls.VBCompatibleControls.CompatibleGroupBox
    Friend WithEvents stpVertical_Copy4 As System.Windows.Controls.StackPanel
    Friend WithEvents QAchkboxMergeMerge_B3 As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    Friend WithEvents QAchkboxMergeExtend_B4 As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    Friend WithEvents Frame13 As EvtaTra.UIControls.VBCompatibleControls.CompatibleGroupBox
    Friend WithEvents stpVertical_Copy5 As System.Windows.Controls.StackPanel
    Friend WithEvents QAchkboxMovePercent_B5 As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    Friend WithEvents QAchkboxSymbolColLabel_B6 As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    ''' <summary>
    ''' Frame29 holds three number-format check boxes, NumFormatNegParen, NumFormatEmDash and
    ''' OutsideParens, none of which carries a suffix.
    ''' </summary>
    Friend WithEvents Frame29 As EvtaTra.UIControls.VBCompatibleControls.CompatibleGroupBox
    Friend WithEvents stpVertical_Copy6 As System.Windows.Controls.StackPanel
    Friend WithEvents QAchkboxNumFormatNegParen As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    Friend WithEvents QAchkboxNumFormatEmDash As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    Friend WithEvents QAchkboxOutsideParens As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    ''' <summary>
    ''' Initial Import item: B7 to B11 are declared first, then Frame26 with the custom formatting
    ''' controls.
    ''' </summary>
    Friend WithEvents QAntabWordTablesInitialImport As EvtaTra.UIControls.VBCompatibleControls.CompatibleTabItem
    Friend WithEvents WordTablesInitialImportTab As System.Windows.Controls.StackPanel
    Friend WithEvents QAchkboxTableColor_B7 As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    Friend WithEvents QAchkboxFontNormal_B8 As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    Friend WithEvents QAchkboxStripFormats_B9 As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    Friend WithEvents QAchkboxLeftAlign_B10 As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    Friend WithEvents QAchkboxClearFill_B11 As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    Friend WithEvents Frame26 As EvtaTra.UIControls.VBCompatibleControls.CompatibleGroupBox
    Friend WithEvents stpVertical_Copy As System.Windows.Controls.StackPanel
    ''' <summary>
    ''' The custom formatting check box and QAtxtCustomFormattingMacro are declared together in
    ''' Frame26, with Label60 as a CompatibleLabel caption and Label59 as a TextBlock after the text
    ''' box.
    ''' </summary>
    Friend WithEvents QAchkboxCustomFormatting As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    Friend WithEvents stpHorizontal_Copy17 As System.Windows.Controls.StackPanel
    Friend WithEvents Label60 As EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel
    Friend WithEvents QAtxtCustomFormattingMacro As EvtaTra.UIControls.VBCompatibleControls.CompatibleTextBox
    Friend WithEvents Label59 As System.Windows.Controls.TextBlock
    ''' <summary>
    ''' New Tables item: B12 to B14 are declared directly, and B15 and B16 sit inside Frame14 on a
    ''' horizontal stack panel.
    ''' </summary>
    Friend WithEvents QAntabWordTablesNewTables As EvtaTra.UIControls.VBCompatibleControls.CompatibleTabItem
    Friend WithEvents WordTablesNewTablesTab As System.Windows.Controls.StackPanel
    Friend WithEvents QAchkboxNoPadding_B12 As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    Friend WithEvents QAchkboxAutoResize_B13 As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    Friend WithEvents QAchkboxAutoHeight_B14 As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    Friend WithEvents Frame14 As EvtaTra.UIControls.VBCompatibleControls.CompatibleGroupBox
    Friend WithEvents stpHorizontal_Copy18 As System.Windows.Controls.StackPanel
    Friend WithEvents QAchkboxKillBlankRows_B15 As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    Friend WithEvents QAchkboxKillBlankCols_B16 As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    Friend WithEvents QAntabWordTablesAutoFormat As EvtaTra.UIControls.VBCompatibleControls.CompatibleTabItem
    ''' <summary>
    ''' Fourth tab control, declared right after the AutoFormat item; its QAntab items are General,
    ''' NormalTables, WideTables and TabbedTables.
    ''' </summary>
    Friend WithEvents QAmpgAutoFormat As EvtaTra.UIControls.VBCompatibleControls.CompatibleTabControl
    Friend WithEvents QAntabAutoFormatGeneral As EvtaTra.UIControls.VBCompatibleControls.CompatibleTabItem
    Friend WithEvents WordTablesAutoFormatGeneral As System.Windows.Controls.StackPanel
    ''' <summary>
    ''' D17 is the only D-suffixed control outside the threshold-and-width combos and the padding
    ''' and header-size combos declared later.
    ''' </summary>
    Friend WithEvents QAchkboxRunOnBuild_D17 As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    Friend WithEvents QAchkboxApplyFontFormatting As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    Friend WithEvents QAchkboxApplyParagraphAlignment As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    Friend WithEvents Frame16 As EvtaTra.UIControls.VBCompatibleControls.CompatibleGroupBox
    Friend WithEvents stpHorizontal_Copy19 As System.Windows.Controls.StackPanel
    ''' <summary>
    ''' Two radio buttons for underlining, AllHeaderCells and MergedHeaderCells, declared as
    ''' separate fields in Frame16.
    ''' </summary>
    Friend WithEvents QArbtnUnderlineAllHeaderCells As EvtaTra.UIControls.VBCompatibleControls.CompatibleRadioButton
    Friend WithEvents QArbtnUnderlineMergedHeaderCells As EvtaTra.UIControls.VBCompatibleControls.CompatibleRadioButton
    ''' <summary>
    ''' Frame21 holds nine combo boxes arranged by three TextBlocks: Label43 before the Thresh row,
    ''' Label46 before the LargeWidth row and Label47 before the RegWidth row.
    ''' </summary>
    Friend WithEvents Frame21 As EvtaTra.UIControls.VBCompatibleControls.CompatibleGroupBox
    Friend WithEvents Label43 As System.Windows.Controls.TextBlock
    ''' <summary>
    ''' D1 to D9 step through the Thresh, LargeWidth and RegWidth rows in Std, TwoCol, Land order,
    ''' so the suffix is (row - 1) * 3 + column; for example LargeWidth is row 2 and TwoCol is
    ''' column 2, giving D5 on QAcmbTwoColLargeWidth_D5.
    ''' </summary>
    Friend WithEvents QAcmbStdThresh_D1 As EvtaTra.UIControls.VBCompatibleControls.CompatibleComboBox
    Friend WithEvents QAcmbTwoColThresh_D2 As EvtaTra.UIControls.VBCompatibleControls.CompatibleComboBox
    Friend WithEvents QAcmbLandThresh_D3 As EvtaTra.UIControls.VBCompatibleControls.CompatibleComboBox
    Friend WithEvents Label46 As System.Windows.Controls.TextBlock
    Friend WithEvents QAcmbStdLargeWidth_D4 As EvtaTra.UIControls.VBCompatibleControls.CompatibleComboBox
    Friend WithEvents QAcmbTwoColLargeWidth_D5 As EvtaTra.UIControls.VBCompatibleControls.CompatibleComboBox
    Friend WithEvents QAcmbLandLargeWidth_D6 As EvtaTra.UIControls.VBCompatibleControls.CompatibleComboBox
    Friend WithEvents Label47 As System.Windows.Controls.TextBlock
    Friend WithEvents QAcmbStdRegWidth_D7 As EvtaTra.UIControls.VBCompatibleControls.CompatibleComboBox
    Friend WithEvents QAcmbTwoColRegWidth_D8 As EvtaTra.UIControls.VBCompatibleControls.CompatibleComboBox
    Friend WithEvents QAcmbLandRegWidth_D9 As EvtaTra.UIControls.VBCompatibleControls.CompatibleComboBox
    ''' <summary>
    ''' Normal tables item: of its combo boxes only the padding and header font size carry suffixes,
    ''' D10 and D11.
    ''' </summary>
    Friend WithEvents QAntabAutoFormatNormalTables As EvtaTra.UIControls.VBCompatibleControls.CompatibleTabItem
    Friend WithEvents Word_TablesAutoFormatNormalTables As System.Windows.Controls.StackPanel
    ''' <summary>
    ''' Frame22 pairs horizontal padding (D10) with vertical padding, each introduced by a
    ''' CompatibleLabel.
    ''' </summary>
    Friend WithEvents Frame22 As EvtaTra.UIControls.VBCompatibleControls.CompatibleGroupBox
    Friend WithEvents stpHorizontal_Copy20 As System.Windows.Controls.StackPanel
    Friend WithEvents Label9 As EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel
    Friend WithEvents QAcmbNormPadding_D10 As EvtaTra.UIControls.VBCompatibleControls.CompatibleComboBox
    Friend WithEvents Label51 As EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel
    Friend WithEvents QAcmbNormalVertPadding As EvtaTra.UIControls.VBCompatibleControls.CompatibleComboBox
    Friend WithEvents Frame23 As EvtaTra.UIControls.VBCompatibleControls.CompatibleGroupBox
    Friend WithEvents stpHorizontal_Copy21 As System.Windows.Controls.StackPanel
    Friend WithEvents Label27 As EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel
    Friend WithEvents QAcmbNormalHeaderFontSize_D11 As EvtaTra.UIControls.VBCompatibleControls.CompatibleComboBox
    Friend WithEvents Label52 As EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel
    Friend WithEvents QAcmbNormalHeaderRowHeight As EvtaTra.UIControls.VBCompatibleControls.CompatibleComboBox
    ''' <summary>
    ''' Frame7 stacks three horizontal rows, body font name, Asian body font name and body font
    ''' size, before the bold, italic and row height controls.
    ''' </summary>
    Friend WithEvents Frame7 As EvtaTra.UIControls.VBCompatibleControls.CompatibleGroupBox
    Friend WithEvents stpVertical_Copy7 As System.Windows.Controls.StackPanel
    Friend WithEvents stpHorizontal_Copy22 As System.Windows.Controls.StackPanel
    Friend WithEvents Label25 As EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel
    Friend WithEvents QAcmbNormalBodyFontName As EvtaTra.UIControls.VBCompatibleControls.CompatibleComboBox
    Friend WithEvents stpHorizontal_Copy23 As System.Windows.Controls.StackPanel
    Friend WithEvents Label61 As EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel
    ''' <summary>
    ''' A separate Asian body font combo sits beside the regular body font combo; the Large and
    ''' Tabbed sets repeat the same pairing.
    ''' </summary>
    Friend WithEvents QAcmbAsianNormalBodyFontName As EvtaTra.UIControls.VBCompatibleControls.CompatibleComboBox
    Friend WithEvents stpHorizontal_Copy24 As System.Windows.Controls.StackPanel
    Friend WithEvents Label22 As EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel
    Friend WithEvents QAcmbNormalBodyFontSize As EvtaTra.UIControls.VBCompatibleControls.CompatibleComboBox
    Friend WithEvents Label21 As EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel
    Friend WithEvents stpHorizontal_Copy25 As System.Windows.Controls.StackPanel
    Friend WithEvents QAchkboxNormalBodyFontBold As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    Friend WithEvents QAchkboxNormalBodyFontItalic As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    Friend WithEvents Label53 As EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel
    Friend WithEvents QAcmbNormalBodyRowHeight As EvtaTra.UIControls.VBCompatibleControls.CompatibleComboBox
    ''' <summary>
    ''' Wide tables item: each Normal control has a Large counterpart in the same order, from
    ''' padding and vertical padding through header size, header row height, body font, Asian font,
    ''' size, bold, italic and body row height, so the two tabs' declarations line up one for one.
    ''' </summary>
    Friend WithEvents QAntabAutoFormatWideTables As EvtaTra.UIControls.VBCompatibleControls.CompatibleTabItem
    Friend WithEvents WordTablesAutoFormatWideTables As System.Windows.Controls.StackPanel
    Friend WithEvents Frame24 As EvtaTra.UIControls.VBCompatibleControls.CompatibleGroupBox
    Friend WithEvents stpHorizontal_Copy26 As System.Windows.Controls.StackPanel
    Friend WithEvents Label54 As EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel
    ''' <summary>
    ''' Carries D13, the Large counterpart of QAcmbNormPadding_D10.
    ''' </summary>
    Friend WithEvents QAcmbLargePadding_D13 As EvtaTra.UIControls.VBCompatibleControls.CompatibleComboBox
    Friend WithEvents Label55 As EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel
    Friend WithEvents QAcmbLargeVertPadding As EvtaTra.UIControls.VBCompatibleControls.CompatibleComboBox
    Friend WithEvents Frame25 As EvtaTra.UIControls.VBCompatibleControls.CompatibleGroupBox
    Friend WithEvents stpHorizontal_Copy27 As System.Windows.Controls.StackPanel
    Friend WithEvents Label56 As EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel
    ''' <summary>
    ''' Carries D14, the Large counterpart of QAcmbNormalHeaderFontSize_D11.
    ''' </summary>
    Friend WithEvents QAcmbLargeHeaderFontSize_D14 As EvtaTra.UIControls.VBCompatibleControls.CompatibleComboBox
    Friend WithEvents Label57 As EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel
    Friend WithEvents QAcmbLargeHeaderRowHeight As EvtaTra.UIControls.VBCompatibleControls.CompatibleComboBox
    Friend WithEvents Frame8 As EvtaTra.UIControls.VBCompatibleControls.CompatibleGroupBox
    Friend WithEvents stpVertical_Copy8 As System.Windows.Controls.StackPanel
    Friend WithEvents stpHorizontal_Copy28 As System.Windows.Controls.StackPanel
    Friend WithEvents Label24 As EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel
    Friend WithEvents QAcmbLargeBodyFontName As EvtaTra.UIControls.VBCompatibleControls.CompatibleComboBox
    Friend WithEvents stpHorizontal_Copy29 As System.Windows.Controls.StackPanel
    Friend WithEvents Label62 As EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel
    Friend WithEvents QAcmbAsianLargeBodyFontName As EvtaTra.UIControls.VBCompatibleControls.CompatibleComboBox
    Friend WithEvents stpHorizontal_Copy30 As System.Windows.Controls.StackPanel
    Friend WithEvents Label10 As EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel
    Friend WithEvents QAcmbLargeBodyFontSize As EvtaTra.UIControls.VBCompatibleControls.CompatibleComboBox
    Friend WithEvents Label26 As EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel
    Friend WithEvents stpHorizontal_Copy31 As System.Windows.Controls.StackPanel
    Friend WithEvents QAchkboxLargeBodyFontBold As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    Friend WithEvents QAchkboxLargeBodyFontItalic As EvtaTra.UIControls.VBCompatibleControls.CompatibleCheckBox
    Friend WithEvents Label58 As EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel
    Friend WithEvents QAcmbLargeBodyRowHeight As EvtaTra.UIControls.VBCompatibleControls.CompatibleComboBox
    ''' <summary>
    ''' Tabbed tables item: its declarations cover header font size, header row height, body font
    ''' name and Asian body font name, with no D suffixes.
    ''' </summary>
    Friend WithEvents QAntabAutoFormatTabbedTables As EvtaTra.UIControls.VBCompatibleControls.CompatibleTabItem
    Friend WithEvents WordTablesAutoFormatTabbedTables As System.Windows.Controls.StackPanel
    Friend WithEvents Frame33 As EvtaTra.UIControls.VBCompatibleControls.CompatibleGroupBox
    Friend WithEvents stpHorizontal_Copy32 As System.Windows.Controls.StackPanel
    Friend WithEvents Label75 As EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel
    Friend WithEvents QAcmbTabbedHeaderFontSize As EvtaTra.UIControls.VBCompatibleControls.CompatibleComboBox
    Friend WithEvents Label76 As EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel
    Friend WithEvents QAcmbTabbedHeaderRowHeight As EvtaTra.UIControls.VBCompatibleControls.CompatibleComboBox
    ''' <summary>
    ''' Frame34 stacks the tabbed body font name row and the Asian body font name row vertically.
    ''' </summary>
    Friend WithEvents Frame34 As EvtaTra.UIControls.VBCompatibleControls.CompatibleGroupBox
    Friend WithEvents stpVertical_Copy9 As System.Windows.Controls.StackPanel
    Friend WithEvents stpHorizontal_Copy33 As System.Windows.Controls.StackPanel
    Friend WithEvents Label77 As EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel
    Friend WithEvents QAcmbTabbedBodyFontName As EvtaTra.UIControls.VBCompatibleControls.CompatibleComboBox
    Friend WithEvents stpHorizontal_Copy34 As System.Windows.Controls.StackPanel
    Friend WithEvents Label81 As EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel
    ''' <summary>
    ''' Last field in the class; like the Normal and Large Asian body font combos, it sits on its
    ''' own stack panel after the regular body font combo.
    ''' </summary>
    Friend WithEvents QAcmbAsianTabbedBodyFontName As EvtaTra.UIControls.VBCompatibleControls.CompatibleComboBox
End Class
