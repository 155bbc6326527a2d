Imports System.Windows.Markup

Imports EvtaTra.UIControls.VBCompatibleControls

Imports DMFastTrack.CoiComCommunicator
Imports System.Windows
Imports TalviDex.VbaForms

Namespace VbaForms

    <Microsoft.VisualBasic.CompilerServices.DesignerGenerated>
    Partial Public Class fUserSettings
        Inherits DMVBLibB.ValidSettingCompatibleWindow
        Implements IComponentConnector

        'The new instance of the object holding user settings
        Friend gUserSettings As cUserSettings

        'UserForm module level variables
        Private ReadOnly ScratchPadWorkbook As ScratchWorkbook

        ''' <summary>
        ''' Held as a String rather than a Date, so it starts as Nothing in each new window. Any
        ''' date arithmetic on it needs a conversion first, and SmartFillDateEnd below follows the
        ''' same rule.
        ''' </summary>
        Private SmartFillDateStart As String
        ''' <summary>
        ''' Paired with SmartFillDateStart, but the two are independent fields. Their types do not
        ''' force the start to come before the end, so code that sets them has to keep that order
        ''' itself.
        ''' </summary>
        Private SmartFillDateEnd As String

        'The current style toggle
        Private CurrentStyleToggle As cStyleToggle

        ''' <summary>
        ''' Tracked apart from CurrentStyleToggle. Like every current-toggle field, it is Nothing
        ''' until assigned, so code that reads it first must check for Nothing.
        ''' </summary>
        Private CurrentColorToggle As cLongToggle

        ''' <summary>
        ''' Holds a cTableStyleToggle in its own field, so assigning CurrentStyleToggle leaves this
        ''' one as it was, and the reverse.
        ''' </summary>
        Private CurrentTableStyleToggle As cTableStyleToggle

        ''' <summary>
        ''' Starts as Nothing in each window, as the other current-toggle fields do, and keeps its
        ''' value only for the life of this window instance.
        ''' </summary>
        Private CurrentRowColumnStyleToggle As cRowColumnStyleToggle

        'The current number counter
        Private IntervalValueRight As Long
        ''' <summary>
        ''' A VB Long is 64-bit. Like IntervalValueRight, this starts at 0 in each new window until
        ''' code assigns it.
        ''' </summary>
        Private IntervalValueDown As Long
        ''' <summary>
        ''' A Long that starts at 0. As a plain instance field, its value lasts only as long as this
        ''' window object.
        ''' </summary>
        Private XLCalc As Long
        ''' <summary>
        ''' Starts False in every new window. Being an instance field, it is not carried over from
        ''' one window to the next.
        ''' </summary>
        Private WkbSaved As Boolean

        'Used to track if the form has completed initialization
        Private bInitialized As Boolean

        'Used to track if the style toggle preview should be updated upon the toggle changing
        Private bSkipUpdateStyleTogglePreview As Boolean

        'Used to track if the table style toggle preview should be updated upon the toggle changing
        Private bSkipUpdateTableStyleTogglePreview As Boolean

        'Used to track if the undo wkb has changed
        Private gUndoChanged As Boolean

        ''' <summary>
        ''' Like the other Boolean fields, these start False for every new window, so previews count
        ''' as not yet generated until code here sets them.
        ''' </summary>
        Private bTablePreviewsGenerated As Boolean
        Private bStylePreviewsGenerated As Boolean
        Private bHasClickedImport As Boolean

        ''' <summary>
        ''' The WithEvents fields below are set when the view is loaded (InitializeFields joins each
        ''' to the view's control of its name) and stay Nothing until then. Assigning a new object to
        ''' one of them moves any Handles-bound handlers to that object.
        ''' </summary>
        Friend WithEvents QAwndUserSettings As fUserSettings
        ''' <summary>
        ''' A plain WPF Grid rather than one of the Compatible wrappers, so code uses the standard
        ''' WPF Grid members on it.
        ''' </summary>
        Friend WithEvents LayoutRoot As System.Windows.Controls.Grid
        ''' <summary>
        ''' The class declares six CompatibleTabItem fields: QAtabGeneral, QAtabFilllingFormulaAdj,
        ''' QAtabStyleCycles, QAtabTableStyleCycles, QAtabColorOtherCycles and
        ''' QAtabUndoCapabilities. Code that refers to one must use exactly these spellings.
        ''' </summary>
        Friend WithEvents QAmpgUserSettings As CompatibleTabControl
        ''' <summary>
        ''' Friend makes every one of these fields reachable from any code in the same assembly.
        ''' Renaming a field therefore breaks callers outside this class as well as the name it is
        ''' joined to in the view.
        ''' </summary>
        Friend WithEvents QAtabGeneral As CompatibleTabItem
        ''' <summary>
        ''' A StackPanel's direction comes from its own Orientation property, not from its field
        ''' name. Names such as stpVertical2 or stpHorizontal5 do not set how children are stacked.
        ''' </summary>
        Friend WithEvents stpVertical2 As System.Windows.Controls.StackPanel
        ''' <summary>
        ''' A CompatibleGroupBox. The five check boxes declared after it are separate fields, each
        ''' with its own checked state.
        ''' </summary>
        Friend WithEvents fmAutoColor As CompatibleGroupBox
        Friend WithEvents stpHorizontal5 As System.Windows.Controls.StackPanel
        Friend WithEvents stpVertical_Copy18 As System.Windows.Controls.StackPanel
        ''' <summary>
        ''' QAchkboxAutoColor and the four AutoColor check boxes after it are independent fields.
        ''' Their declarations do not link them, so clearing this one does not by itself change or
        ''' disable the others.
        ''' </summary>
        Friend WithEvents QAchkboxAutoColor As CompatibleCheckBox
        Friend WithEvents QAchkboxAutoColorText As CompatibleCheckBox
        Friend WithEvents QAchkboxAutoColorDate As CompatibleCheckBox
        Friend WithEvents QAchkboxAutoColorHyperlinks As CompatibleCheckBox
        ''' <summary>
        ''' The name is used as written, including its mixed-case middle part. Markup or code that
        ''' names this field must match the spelling exactly.
        ''' </summary>
        Friend WithEvents QAchkboxAutoColorBelreVoFormula As CompatibleCheckBox
        Friend WithEvents fmColors As CompatibleGroupBox
        Friend WithEvents stpHorizontal_Copy20 As System.Windows.Controls.StackPanel
        Friend WithEvents stpVertical_Copy19 As System.Windows.Controls.StackPanel
        Friend WithEvents stpHorizontal_Copy21 As System.Windows.Controls.StackPanel
        ''' <summary>
        ''' Label24, Label24_Copy, Label24_Copy1 and Label24_Copy2 are four distinct fields despite
        ''' the shared stem. Each refers to its own label.
        ''' </summary>
        Friend WithEvents Label24 As CompatibleLabel
        ''' <summary>
        ''' This class declares no field of a color type. A color tied to this label therefore has
        ''' to be read from or written to the label's own properties.
        ''' </summary>
        Friend WithEvents QAlblInputColor As CompatibleLabel
        Friend WithEvents stpHorizontal_Copy22 As System.Windows.Controls.StackPanel
        Friend WithEvents Label24_Copy As CompatibleLabel
        Friend WithEvents QAlblPartialInputColor As CompatibleLabel
        Friend WithEvents stpHorizontal_DummyNumbers As System.Windows.Controls.StackPanel
        Friend WithEvents Label_DummyNumbers As CompatibleLabel
        ''' <summary>
        ''' A CompatibleLabel like the other color labels, declared under the
        ''' stpHorizontal_DummyNumbers panel field. That panel, unlike its numbered neighbours, has
        ''' a descriptive name.
        ''' </summary>
        Friend WithEvents QAlblDummyNumberColor As CompatibleLabel
        Friend WithEvents stpVertical_Copy20 As System.Windows.Controls.StackPanel
        Friend WithEvents stpHorizontal_Copy23 As System.Windows.Controls.StackPanel
        Friend WithEvents Label7 As CompatibleLabel
        Friend WithEvents QAlblFmlaColor As CompatibleLabel
        Friend WithEvents stpHorizontal_Copy24 As System.Windows.Controls.StackPanel
        Friend WithEvents Label24_Copy1 As CompatibleLabel
        Friend WithEvents QAlblHyperLinkColor As CompatibleLabel
        Friend WithEvents stpHorizontal_Copy16 As System.Windows.Controls.StackPanel
        Friend WithEvents Label24_Copy2 As CompatibleLabel
        Friend WithEvents QAlblContextLinkColor As CompatibleLabel
        Friend WithEvents stpVertical_Copy21 As System.Windows.Controls.StackPanel
        Friend WithEvents stpHorizontal_Copy25 As System.Windows.Controls.StackPanel
        Friend WithEvents Label1_Copy As CompatibleLabel
        Friend WithEvents QAlblWksLinkColor As CompatibleLabel
        Friend WithEvents stpHorizontal_Copy26 As System.Windows.Controls.StackPanel
        Friend WithEvents Label1_Copy1 As CompatibleLabel
        Friend WithEvents QAlblWkbLinkColor As CompatibleLabel
        Friend WithEvents stpHorizontal_Copy27 As System.Windows.Controls.StackPanel
        Friend WithEvents Label1_Copy2 As CompatibleLabel
        Friend WithEvents QAlblOtherFSetFmlaColor As CompatibleLabel
        ''' <summary>
        ''' QAcmbHistorical and QAcmbProjected are separate combo boxes. Each keeps its own
        ''' selection.
        ''' </summary>
        Friend WithEvents QAcmbHistorical As CompatibleComboBox
        Friend WithEvents QAcmbProjected As CompatibleComboBox
        ''' <summary>
        ''' QAchkboxSumBar and QAchkboxGroupRows are separate check boxes with no declared link
        ''' between them.
        ''' </summary>
        Friend WithEvents QAchkboxSumBar As CompatibleCheckBox
        Friend WithEvents QAchkboxGroupRows As CompatibleCheckBox
        Friend WithEvents stpHorizontal_Copy28 As System.Windows.Controls.StackPanel
        Friend WithEvents stpHorizontal_Copy29 As System.Windows.Controls.StackPanel
        Friend WithEvents stpVertical_Copy22 As System.Windows.Controls.StackPanel
        Friend WithEvents stpHorizontal_Copy30 As System.Windows.Controls.StackPanel
        ''' <summary>
        ''' Each style combo box here is declared next to a label field (lblWksStyle,
        ''' lblPaintbrushStyle, lblErrorMsg). The labels are distinct fields and carry no selection
        ''' themselves.
        ''' </summary>
        Friend WithEvents lblWksStyle As CompatibleLabel
        Friend WithEvents QAcmbWksStyle As CompatibleComboBox
        Friend WithEvents stpHorizontal_Copy31 As System.Windows.Controls.StackPanel
        Friend WithEvents lblPaintbrushStyle As CompatibleLabel
        Friend WithEvents QAcmbPaintbrushStyle As CompatibleComboBox
        Friend WithEvents stpHorizontal_Copy32 As System.Windows.Controls.StackPanel
        Friend WithEvents lblErrorMsg As CompatibleLabel
        Friend WithEvents QAcmbErrorMsg As CompatibleComboBox
        ''' <summary>
        ''' Declared apart from QAcmbErrorMsg. Its checked state and that combo box's selection are
        ''' two separate values.
        ''' </summary>
        Friend WithEvents QAchkboxUseIfError As CompatibleCheckBox
        Friend WithEvents stpHorizontal_Copy35 As System.Windows.Controls.StackPanel
        Friend WithEvents lblQuickMultiplyBy As CompatibleLabel
        ''' <summary>
        ''' As a text box it yields text. A multiplier taken from it has to be parsed, and the text
        ''' may be empty or not a number.
        ''' </summary>
        Friend WithEvents QAtxtQuickMultiplyBy As CompatibleTextBox
        Friend WithEvents lblQuickDivideBy As CompatibleLabel
        ''' <summary>
        ''' Same as QAtxtQuickMultiplyBy: a divisor read from this text arrives as a string. A
        ''' parsed value of zero would make a division meaningless.
        ''' </summary>
        Friend WithEvents QAtxtQuickDivideBy As CompatibleTextBox
        Friend WithEvents QAchkboxAutoExpandCols As CompatibleCheckBox
        Friend WithEvents QAchkboxClearConditionalFormats As CompatibleCheckBox
        Friend WithEvents fmZoomInterval As CompatibleGroupBox
        Friend WithEvents stpVertical_Copy23 As System.Windows.Controls.StackPanel
        ''' <summary>
        ''' The one radio button field declared after fmZoomInterval. Other buttons that may share
        ''' its group are not named by fields in this class.
        ''' </summary>
        Friend WithEvents QArbtnZoom5 As CompatibleRadioButton
        Friend WithEvents QAchkboxAdjustRight As CompatibleCheckBox
        Friend WithEvents QAchkboxShowRight As CompatibleCheckBox
        Friend WithEvents fmCopy1 As CompatibleGroupBox
        Friend WithEvents stpVertical_Copy2 As System.Windows.Controls.StackPanel
        ''' <summary>
        ''' QArbtnContiguousDown, QArbtnIntervalsDown, QArbtnAllDown and QArbtnAllIntervalsDown are
        ''' four separate fields. Any mutual exclusion between them comes from how they are grouped
        ''' in the view, not from these declarations.
        ''' </summary>
        Friend WithEvents QArbtnContiguousDown As CompatibleRadioButton
        Friend WithEvents QArbtnIntervalsDown As CompatibleRadioButton
        Friend WithEvents QArbtnAllDown As CompatibleRadioButton
        Friend WithEvents QArbtnAllIntervalsDown As CompatibleRadioButton
        ''' <summary>
        ''' Unlike its neighbours, this field is a DockPanel, so code that works with its children
        ''' must not cast it to StackPanel.
        ''' </summary>
        Friend WithEvents stpHorizontal_Copy2 As System.Windows.Controls.DockPanel
        ''' <summary>
        ''' A CompatibleLabel placed under the DockPanel field declared just above. Its docking side
        ''' is set on the label in the view, not here.
        ''' </summary>
        Friend WithEvents lblXDown As CompatibleLabel
        ''' <summary>
        ''' A text box, so the interval it shows is text. It is a different field from the Long
        ''' IntervalValueDown, and the two hold separate values unless code copies one into the
        ''' other.
        ''' </summary>
        Friend WithEvents QAtxtIntervalDown As CompatibleTextBox
        ''' <summary>
        ''' A CompatibleSpinner declared beside QAtxtIntervalDown. Any link between the spinner's
        ''' value and that text is made by code, not by these declarations.
        ''' </summary>
        Friend WithEvents QAspnValueDown As CompatibleSpinner
        Friend WithEvents QAchkboxStopAtSum As CompatibleCheckBox
        Friend WithEvents fmSettings1 As CompatibleGroupBox
        Friend WithEvents stpVertical_Copy3 As System.Windows.Controls.StackPanel
        Friend WithEvents QAchkboxFormulasDown As CompatibleCheckBox
        Friend WithEvents stpHorizontal_Copy3 As System.Windows.Controls.StackPanel
        Friend WithEvents QAchkboxValuesDown As CompatibleCheckBox
        ''' <summary>
        ''' QAcmbOpsDown and QAtxtValueDown are separate controls, so an operation choice and its
        ''' operand are read from two places.
        ''' </summary>
        Friend WithEvents QAcmbOpsDown As CompatibleComboBox
        Friend WithEvents QAtxtValueDown As CompatibleTextBox
        Friend WithEvents QAchkboxSkipTextDown As CompatibleCheckBox
        Friend WithEvents QAchkboxFormatDown As CompatibleCheckBox
        Friend WithEvents QAchkboxAdjustDown As CompatibleCheckBox
        Friend WithEvents QAchkboxShowDown As CompatibleCheckBox
        ''' <summary>
        ''' The name keeps its triple l. Code or markup that refers to this tab must match it
        ''' exactly.
        ''' </summary>
        Friend WithEvents QAtabFilllingFormulaAdj As CompatibleTabItem
        Friend WithEvents fmSmartFillDates As CompatibleGroupBox
        ''' <summary>
        ''' Named Left, this StackPanel field hides the window's own Left position property and the
        ''' Left string function inside this class. Use MyBase.Left for the window position and
        ''' Strings.Left for text.
        ''' </summary>
        Friend WithEvents Left As System.Windows.Controls.StackPanel
        Friend WithEvents stpHorizontal_Copy4 As System.Windows.Controls.StackPanel
        Friend WithEvents lblStartDate As CompatibleLabel
        ''' <summary>
        ''' Month and year come from two separate combo boxes. A full start date needs a selection
        ''' in both.
        ''' </summary>
        Friend WithEvents QAcmbStartMonthDates As CompatibleComboBox
        Friend WithEvents QAcmbStartYearDates As CompatibleComboBox
        Friend WithEvents stpHorizontal_Copy5 As System.Windows.Controls.StackPanel
        Friend WithEvents lblEndDate As CompatibleLabel
        ''' <summary>
        ''' The end date is split the same way as the start, into QAcmbEndMonthDates and
        ''' QAcmbEndYearDates.
        ''' </summary>
        Friend WithEvents QAcmbEndMonthDates As CompatibleComboBox
        Friend WithEvents QAcmbEndYearDates As CompatibleComboBox
        Friend WithEvents stpHorizontal_Copy6 As System.Windows.Controls.StackPanel
        Friend WithEvents lblFormat As CompatibleLabel
        ''' <summary>
        ''' QAcmbFormatDates and QAcmbSpacingDates are separate combo boxes. The date format and the
        ''' spacing are chosen independently.
        ''' </summary>
        Friend WithEvents QAcmbFormatDates As CompatibleComboBox
        Friend WithEvents stpHorizontal_Copy7 As System.Windows.Controls.StackPanel
        Friend WithEvents lblSpacing As CompatibleLabel
        Friend WithEvents QAcmbSpacingDates As CompatibleComboBox
        ''' <summary>
        ''' Named Right, this field hides the Right string function inside this class, so string
        ''' code here must call Strings.Right.
        ''' </summary>
        Friend WithEvents Right As System.Windows.Controls.StackPanel
        Friend WithEvents fmDateUnit As CompatibleGroupBox
        Friend WithEvents stpVertical_Copy4 As System.Windows.Controls.StackPanel
        ''' <summary>
        ''' Three radio buttons for the date unit, each its own field. Reading the chosen unit means
        ''' checking each one's state.
        ''' </summary>
        Friend WithEvents QArbtnDayDates As CompatibleRadioButton
        Friend WithEvents QArbtnMonthDates As CompatibleRadioButton
        Friend WithEvents QArbtnYearDates As CompatibleRadioButton
        Friend WithEvents fmDirection As CompatibleGroupBox
        Friend WithEvents stpVertical As System.Windows.Controls.StackPanel
        ''' <summary>
        ''' QArbtnAcrossDates and QArbtnDownDates are two separate fields, each with its own checked
        ''' state.
        ''' </summary>
        Friend WithEvents QArbtnAcrossDates As CompatibleRadioButton
        Friend WithEvents QArbtnDownDates As CompatibleRadioButton
        ''' <summary>
        ''' A check box distinct from QAchkboxShowNumbers further down, so the dates and numbers
        ''' sections each keep their own setting.
        ''' </summary>
        Friend WithEvents QAchkboxShowDates As CompatibleCheckBox
        Friend WithEvents stpHorizontal1 As System.Windows.Controls.StackPanel
        Friend WithEvents stpVertical_Copy5 As System.Windows.Controls.StackPanel
        Friend WithEvents stpHorizontal_Copy10 As System.Windows.Controls.StackPanel
        Friend WithEvents Label3 As CompatibleLabel
        ''' <summary>
        ''' Each spacing combo box here sits between two label fields, as Label3,
        ''' QAcmbFormulaSpacingCol and lblFormulaSpacing1 do. Only the combo box holds a selection.
        ''' </summary>
        Friend WithEvents QAcmbFormulaSpacingCol As CompatibleComboBox
        Friend WithEvents lblFormulaSpacing1 As CompatibleLabel
        Friend WithEvents stpHorizontal_Copy11 As System.Windows.Controls.StackPanel
        Friend WithEvents Label4 As CompatibleLabel
        Friend WithEvents QAcmbReferenceSpacingCol As CompatibleComboBox
        Friend WithEvents lblReferenceSpacing1 As CompatibleLabel
        Friend WithEvents QAchkboxFmlaColSpacing As CompatibleCheckBox
        Friend WithEvents fmSmartFillNumbers As CompatibleGroupBox
        ''' <summary>
        ''' Named Top, this field hides the window's Top position property inside this class, so
        ''' code that moves the window must use MyBase.Top.
        ''' </summary>
        Friend WithEvents Top As System.Windows.Controls.StackPanel
        ''' <summary>
        ''' Row1 and Row2 are StackPanel fields, not Grid RowDefinition objects. They are laid out
        ''' as panels and carry no row index.
        ''' </summary>
        Friend WithEvents Row1 As System.Windows.Controls.StackPanel
        Friend WithEvents stpVertical_Copy6 As System.Windows.Controls.StackPanel
        Friend WithEvents stpHorizontal_Copy8 As System.Windows.Controls.StackPanel
        Friend WithEvents lblStartValue As CompatibleLabel
        ''' <summary>
        ''' QAtxtStartValueNumbers and QAtxtEndValueNumbers are text boxes. Start and end values
        ''' arrive as text and need parsing before any comparison or arithmetic.
        ''' </summary>
        Friend WithEvents QAtxtStartValueNumbers As CompatibleTextBox
        Friend WithEvents stpHorizontal_Copy9 As System.Windows.Controls.StackPanel
        Friend WithEvents lblEndValue As CompatibleLabel
        Friend WithEvents QAtxtEndValueNumbers As CompatibleTextBox
        Friend WithEvents fmInterval As CompatibleGroupBox
        ''' <summary>
        ''' The interval is a third text box, declared after the fmInterval group box. It is read as
        ''' text like the start and end values.
        ''' </summary>
        Friend WithEvents QAtxtIntervalNumbers As CompatibleTextBox
        Friend WithEvents fmType As CompatibleGroupBox
        Friend WithEvents stpVertical_Copy7 As System.Windows.Controls.StackPanel
        ''' <summary>
        ''' Number, currency and percent are three radio button fields. The chosen type is found by
        ''' checking which of them is set.
        ''' </summary>
        Friend WithEvents QArbtnNumberNumbers As CompatibleRadioButton
        Friend WithEvents QArbtnCurrencyNumbers As CompatibleRadioButton
        Friend WithEvents QArbtnPercentNumbers As CompatibleRadioButton
        Friend WithEvents Row2 As System.Windows.Controls.StackPanel
        ''' <summary>
        ''' Unlike Left, this name matches no member of the window and no VB string function, so it
        ''' hides nothing.
        ''' </summary>
        Friend WithEvents Left1 As System.Windows.Controls.StackPanel
        Friend WithEvents stpHorizontal_Copy12 As System.Windows.Controls.StackPanel
        Friend WithEvents lblFormat1 As CompatibleLabel
        Friend WithEvents QAcmbFormatNumbers As CompatibleComboBox
        Friend WithEvents stpHorizontal_Copy13 As System.Windows.Controls.StackPanel
        Friend WithEvents lblSpacing1 As CompatibleLabel
        Friend WithEvents QAcmbSpacingNumbers As CompatibleComboBox
        ''' <summary>
        ''' The numbers section's own show check box, kept apart from QAchkboxShowDates.
        ''' </summary>
        Friend WithEvents QAchkboxShowNumbers As CompatibleCheckBox
        Friend WithEvents fmDirection1 As CompatibleGroupBox
        Friend WithEvents stpVertical_Copy8 As System.Windows.Controls.StackPanel
        ''' <summary>
        ''' QArbtnAcrossNumbers and QArbtnDownNumbers mirror QArbtnAcrossDates and QArbtnDownDates,
        ''' but they are separate fields with separate states.
        ''' </summary>
        Friend WithEvents QArbtnAcrossNumbers As CompatibleRadioButton
        Friend WithEvents QArbtnDownNumbers As CompatibleRadioButton
        Friend WithEvents stpHorizontal2 As System.Windows.Controls.StackPanel
        Friend WithEvents stpVertical_Copy9 As System.Windows.Controls.StackPanel
        Friend WithEvents stpHorizontal_Copy14 As System.Windows.Controls.StackPanel
        Friend WithEvents Label1 As CompatibleLabel
        ''' <summary>
        ''' The row spacing combo boxes mirror the column ones declared earlier
        ''' (QAcmbFormulaSpacingCol, QAcmbReferenceSpacingCol). Each of the four is its own control.
        ''' </summary>
        Friend WithEvents QAcmbFormulaSpacingRow As CompatibleComboBox
        Friend WithEvents lblFormulaSpacing As CompatibleLabel
        Friend WithEvents stpHorizontal_Copy15 As System.Windows.Controls.StackPanel
        Friend WithEvents Label2 As CompatibleLabel
        Friend WithEvents QAcmbReferenceSpacingRow As CompatibleComboBox
        Friend WithEvents lblReferenceSpacing As CompatibleLabel
        Friend WithEvents QAchkboxShowFmlaRowSpacing As CompatibleCheckBox
        Friend WithEvents QAtabStyleCycles As CompatibleTabItem
        Friend WithEvents Label53 As CompatibleLabel
        Friend WithEvents QAcmbStyleToggleName As CompatibleComboBox
        Friend WithEvents Label34 As CompatibleLabel
        ''' <summary>
        ''' Two list boxes on this tab: QAlstStylesInToggle and QAlstAvailableStyles. Each has its
        ''' own items and selection, so moving a style between them means changing both.
        ''' </summary>
        Friend WithEvents QAlstStylesInToggle As CompatibleListBox
        ''' <summary>
        ''' Rename, add, remove and move up or down are five separate buttons, each with its own
        ''' Click event.
        ''' </summary>
        Friend WithEvents QAbtnRenameStyleToggle As CompatibleButton
        Friend WithEvents QAbtnAddStyle As CompatibleButton
        Friend WithEvents QAbtnRemoveStyle As CompatibleButton
        Friend WithEvents QAbtnMoveUpStyle As CompatibleButton
        Friend WithEvents QAbtnMoveDownStyle As CompatibleButton
        Friend WithEvents lblStyleCategory As CompatibleLabel
        Friend WithEvents QAcmbStyleCategory As CompatibleComboBox
        Friend WithEvents lblAvailableStyles As CompatibleLabel
        Friend WithEvents QAlstAvailableStyles As CompatibleListBox
        ''' <summary>
        ''' Edit, create and delete are separate from the add and remove buttons above. They are
        ''' distinct fields with their own events.
        ''' </summary>
        Friend WithEvents QAbtnEditStyle As CompatibleButton
        Friend WithEvents QAbtnCreateStyle As CompatibleButton
        Friend WithEvents QAbtnDeleteStyle As CompatibleButton
        Friend WithEvents fmStylePreviewImage As CompatibleGroupBox
        Friend WithEvents stpVertical_Copy10 As System.Windows.Controls.StackPanel
        Friend WithEvents stpHorizontal3 As System.Windows.Controls.StackPanel
        ''' <summary>
        ''' Five radio buttons declared together: three data lengths, date and text. Each keeps its
        ''' own checked state.
        ''' </summary>
        Friend WithEvents QArbtnDataLong As CompatibleRadioButton
        Friend WithEvents QArbtnDataMedium As CompatibleRadioButton
        Friend WithEvents QArbtnDataShort As CompatibleRadioButton
        Friend WithEvents QArbtnDate As CompatibleRadioButton
        Friend WithEvents QArbtnText As CompatibleRadioButton
        ''' <summary>
        ''' A CompatibleImage, distinct from imgTableStyleTogglePreview and imgColorTogglePreview.
        ''' Each preview has its own image field.
        ''' </summary>
        Friend WithEvents imgStyleTogglePreview As CompatibleImage
        Friend WithEvents QAtabTableStyleCycles As CompatibleTabItem
        ''' <summary>
        ''' These two are plain WPF radio buttons rather than the Compatible wrappers used
        ''' elsewhere, so code that reads them uses the standard WPF members such as IsChecked.
        ''' </summary>
        Friend WithEvents QArbtnCustomTableSC As System.Windows.Controls.RadioButton
        ''' <summary>
        ''' In WPF, radio buttons that share a parent panel or a GroupName exclude each other.
        ''' Whether these two do is decided by the view, not by these fields.
        ''' </summary>
        Friend WithEvents QArbtnEveryOtherSC As System.Windows.Controls.RadioButton
        Friend WithEvents Label5 As CompatibleLabel
        Friend WithEvents QAcmbTableStyleToggleName As CompatibleComboBox
        Friend WithEvents Label56 As CompatibleLabel
        ''' <summary>
        ''' Like the style tab, the table style tab keeps toggle members and available styles in two
        ''' separate list boxes: QAlstTableStylesInToggle and QAlstAvailableTableStyles.
        ''' </summary>
        Friend WithEvents QAlstTableStylesInToggle As CompatibleListBox
        Friend WithEvents QAbtnRenameTableStyleToggle As CompatibleButton
        Friend WithEvents QAbtnAddTableStyle As CompatibleButton
        Friend WithEvents QAbtnRemoveTableStyle As CompatibleButton
        Friend WithEvents QAbtnMoveUpTableStyle As CompatibleButton
        Friend WithEvents QAbtnMoveDownTableStyle As CompatibleButton
        Friend WithEvents Label55 As CompatibleLabel
        Friend WithEvents QAlstAvailableTableStyles As CompatibleListBox
        Friend WithEvents QAbtnEditTableStyle As CompatibleButton
        ''' <summary>
        ''' Named New rather than Create, unlike QAbtnCreateStyle on the style tab. Code must use
        ''' each name as written.
        ''' </summary>
        Friend WithEvents QAbtnNewTableStyle As CompatibleButton
        Friend WithEvents QAbtnDeleteTableStyle As CompatibleButton
        Friend WithEvents fmStylePreview1 As CompatibleGroupBox
        ''' <summary>
        ''' The table style preview has its own image field, so updating it leaves
        ''' imgStyleTogglePreview unchanged.
        ''' </summary>
        Friend WithEvents imgTableStyleTogglePreview As CompatibleImage
        Friend WithEvents QAtabColorOtherCycles As CompatibleTabItem
        Friend WithEvents Label6 As CompatibleLabel
        Friend WithEvents QAcmbColorToggleName As CompatibleComboBox
        Friend WithEvents Label37 As CompatibleLabel
        ''' <summary>
        ''' The colors list box for this tab. Its items and selection are separate from the style
        ''' and table style list boxes.
        ''' </summary>
        Friend WithEvents QAlstColorsInToggle As CompatibleListBox
        Friend WithEvents QAbtnRenameColorToggle As CompatibleButton
        Friend WithEvents QAbtnAddColor As CompatibleButton
        Friend WithEvents QAbtnRemoveColor As CompatibleButton
        Friend WithEvents QAbtnMoveUpColor As CompatibleButton
        Friend WithEvents QAbtnMoveDownColor As CompatibleButton
        ''' <summary>
        ''' QArbtnColorToggles and QArbtnOtherToggles are two separate fields. Which one is set is
        ''' read from each button's own state.
        ''' </summary>
        Friend WithEvents QArbtnColorToggles As CompatibleRadioButton
        Friend WithEvents QArbtnOtherToggles As CompatibleRadioButton
        Friend WithEvents fmInstructions As CompatibleGroupBox
        Friend WithEvents QAlblNewColor As CompatibleLabel
        ''' <summary>
        ''' A text box, so any number entered here arrives as text and may be empty or not numeric.
        ''' </summary>
        Friend WithEvents QAtxtNumberInput As CompatibleTextBox
        Friend WithEvents fmColorPreviewImage As CompatibleGroupBox
        Friend WithEvents lblExplanation As CompatibleLabel
        ''' <summary>
        ''' A plain WPF ScrollViewer. It shows one Content element with scroll bars, so content
        ''' larger than the viewer can be scrolled rather than clipped.
        ''' </summary>
        Friend WithEvents scrlImageColorTogglePreview As System.Windows.Controls.ScrollViewer
        Friend WithEvents imgColorTogglePreview As CompatibleImage
        ''' <summary>
        ''' A label separate from imgColorTogglePreview. Showing or hiding one does not change the
        ''' other.
        ''' </summary>
        Friend WithEvents lblNoPreview As CompatibleLabel
        Friend WithEvents QAtabUndoCapabilities As CompatibleTabItem
        Friend WithEvents stpVertical_Copy11 As System.Windows.Controls.StackPanel
        ''' <summary>
        ''' Lower-case, unlike the other panel fields. VB names are not case-sensitive, so a field
        ''' named Horizontal could not be added beside it.
        ''' </summary>
        Friend WithEvents horizontal As System.Windows.Controls.StackPanel
        Friend WithEvents lblUndoCellMax As CompatibleLabel
        ''' <summary>
        ''' A text box, so the maximum it holds arrives as text and needs parsing before it can be
        ''' compared with a cell count.
        ''' </summary>
        Friend WithEvents QAtxtUndoCellMax As CompatibleTextBox
        Friend WithEvents QAbtnAboutUndo As CompatibleButton
        Friend WithEvents fmApply As CompatibleGroupBox
        Friend WithEvents stpVertical_Copy12 As System.Windows.Controls.StackPanel
        Friend WithEvents lblNote As CompatibleLabel
        Friend WithEvents stpHorizontal4 As System.Windows.Controls.StackPanel
        Friend WithEvents stpVertical_Copy13 As System.Windows.Controls.StackPanel
        ''' <summary>
        ''' Each formatting option on this tab is its own CompatibleCheckBox field. Declaring them
        ''' together links none of them, so the state of each must be read on its own.
        ''' </summary>
        Friend WithEvents QAchkboxFont As CompatibleCheckBox
        Friend WithEvents QAchkboxFontName As CompatibleCheckBox
        Friend WithEvents QAchkboxFontSize As CompatibleCheckBox
        Friend WithEvents QAchkboxFontColor As CompatibleCheckBox
        Friend WithEvents QAchkboxNumber As CompatibleCheckBox
        Friend WithEvents stpVertical_Copy14 As System.Windows.Controls.StackPanel
        ''' <summary>
        ''' This column of check boxes is declared separately from the one above; none of them is
        ''' linked to the others by its declaration.
        ''' </summary>
        Friend WithEvents QAchkboxFontEffects As CompatibleCheckBox
        Friend WithEvents QAchkboxFontStyle As CompatibleCheckBox
        Friend WithEvents QAchkboxUnderline As CompatibleCheckBox
        Friend WithEvents QAchkboxStrikethrough As CompatibleCheckBox
        Friend WithEvents QAchkboxScripts As CompatibleCheckBox
        Friend WithEvents QAchkboxBorder As CompatibleCheckBox
        Friend WithEvents stpVertical_Copy15 As System.Windows.Controls.StackPanel
        ''' <summary>
        ''' QAchkboxAlignment and its two alignment check boxes are separate fields. Their
        ''' declarations do not make the horizontal and vertical boxes follow the main one.
        ''' </summary>
        Friend WithEvents QAchkboxAlignment As CompatibleCheckBox
        Friend WithEvents QAchkboxHorizontalAlignment As CompatibleCheckBox
        Friend WithEvents QAchkboxVerticalAlignment As CompatibleCheckBox
        Friend WithEvents QAchkboxPatterns As CompatibleCheckBox
        Friend WithEvents stpVertical_Copy16 As System.Windows.Controls.StackPanel
        ''' <summary>
        ''' Alignment effects and its four related check boxes are independent fields, like the rest
        ''' on this tab.
        ''' </summary>
        Friend WithEvents QAchkboxAlignmentEffects As CompatibleCheckBox
        Friend WithEvents QAchkboxOrientation As CompatibleCheckBox
        Friend WithEvents QAchkboxIndents As CompatibleCheckBox
        Friend WithEvents QAchkboxShrinkToFit As CompatibleCheckBox
        Friend WithEvents QAchkboxWrapText As CompatibleCheckBox
        ''' <summary>
        ''' The last check box on this tab, declared apart from the alignment group.
        ''' </summary>
        Friend WithEvents QAchkboxFormula As CompatibleCheckBox
        Friend WithEvents Label57 As CompatibleLabel
        Friend WithEvents stpHorizontal As System.Windows.Controls.StackPanel
        ''' <summary>
        ''' OK, Cancel and Apply are three separate button fields, each with its own Click event to
        ''' handle.
        ''' </summary>
        Friend WithEvents QAbtnOKButton As CompatibleButton
        Friend WithEvents QAbtnCancelButton As CompatibleButton
        ''' <summary>
        ''' Apply is declared after Cancel but is a button of its own. Its Click handling is
        ''' separate from the OK button's.
        ''' </summary>
        Friend WithEvents QAbtnApplyButton As CompatibleButton

    End Class

End Namespace
