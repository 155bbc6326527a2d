' Moves the user settings between a cUserSettings object and a settings store addressed by path
' and node name, reached through OnlineSettings. Loading starts in LoadUserSettingsFromDatabase.
' It builds a fresh cUserSettings and fills it in this order: the style collections, each tool's
' JSON record, the plain value nodes through reflection over the three settings tables, and
' finally the toggles. The Save methods run the reverse path, serializing to JSON or text under
' fixed paths such as RalroMex/Spreadsheet Tools. Deleted styles are overwritten with the text
' Deleted rather than removed, and both collection loaders skip that marker. RestoreDefaults
' resets the store and must run before the load when defaults are wanted, as
' RestoreDefaultsAndLoadSettings does.
Option Explicit On

Imports DMVBLibB
Imports TalviDex.mConst
Imports Newtonsoft.Json
Imports System.Runtime.InteropServices
Imports EvtaTra.Extensions
Imports System.Runtime.ExceptionServices
Imports System.Security
Imports EvtaTra.Utilities
Imports BelreVo.Utilities.Atlas.Settings
Imports BelreVo.Utilities.Context

Partial Module mReadWriteModern

    ''' <summary>
    ''' Returns DefaultSettingsConnector.Instance on every call. Every store access in this module
    ''' goes through it, except the style writes in SaveStyleToDatabase and the hotkey action
    ''' lookup.
    ''' </summary>
    Public Function OnlineSettings() As DefaultSettingsConnector
        Return DefaultSettingsConnector.Instance
    End Function

#Region "Tool Settings"

    ''' <summary>
    ''' Reads the SmartCopyRight node as JSON into a SmartCopyModel and copies its members onto
    ''' vUserSettings. A failed deserialization, or a Nothing model, throws before the first
    ''' assignment. So a node that can't be read is logged and every SmartCopyRight field keeps the
    ''' value it already had.
    ''' </summary>
    Private Sub RetrieveSmartCopyRightSettings(vUserSettings As cUserSettings)
        Try
            Dim settingsModel As SmartCopyModel = JsonConvert.DeserializeObject(Of SmartCopyModel)(GetSettingFromDatabase("SmartCopyRight"))
            vUserSettings.SmartCopyRightIntervals = settingsModel.Intervals
            ' The model's InternalValues carries the interval value. The save uses the same
            ' pairing, so both sides must be kept in step.
            vUserSettings.SmartCopyRightIntervalValue = settingsModel.InternalValues
            vUserSettings.SmartCopyRightRule = settingsModel.Rule
            vUserSettings.bSmartCopyRightSkip = settingsModel.Skip
            vUserSettings.bSmartCopyRightFormulas = settingsModel.Formulas
            vUserSettings.bSmartCopyRightValues = settingsModel.Values
            vUserSettings.bSmartCopyRightText = settingsModel.Text
            vUserSettings.SmartCopyRightOp = settingsModel.Op
            vUserSettings.SmartCopyRightValue = settingsModel.Value
            vUserSettings.bSmartCopyRightFormat = settingsModel.Format
            vUserSettings.bSmartCopyRightAdjust = settingsModel.Adjust
            vUserSettings.bSmartCopyRightShow = settingsModel.Show
        Catch ex As Exception
            Logger.LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the model from the SmartCopyRight fields and hands it to
    ''' SerializeAndSaveSettingToDatabase, which stores it as JSON under the SmartCopyRight node.
    ''' The model's StopAtSum is never set here, and RetrieveSmartCopyRightSettings never reads it
    ''' back.
    ''' </summary>
    Public Sub SaveSmartCopyRightSettings(vUserSettings As cUserSettings)
        Try
            Dim settingsModel As New SmartCopyModel With {
                .Intervals = vUserSettings.SmartCopyRightIntervals,
                .InternalValues = vUserSettings.SmartCopyRightIntervalValue,
                .Rule = vUserSettings.SmartCopyRightRule,
                .Skip = vUserSettings.bSmartCopyRightSkip,
                .Formulas = vUserSettings.bSmartCopyRightFormulas,
                .Values = vUserSettings.bSmartCopyRightValues,
                .Text = vUserSettings.bSmartCopyRightText,
                .Op = vUserSettings.SmartCopyRightOp,
                .Value = vUserSettings.SmartCopyRightValue,
                .Format = vUserSettings.bSmartCopyRightFormat,
                .Adjust = vUserSettings.bSmartCopyRightAdjust,
                .Show = vUserSettings.bSmartCopyRightShow
            }
            SerializeAndSaveSettingToDatabase("SmartCopyRight", settingsModel)
        Catch ex As Exception
            Logger.LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Same shape as the right-hand read but for the SmartCopyDown node. The down record also
    ''' carries StopAtSum.
    ''' </summary>
    Private Sub RetrieveSmartCopyDownSettings(vUserSettings As cUserSettings)
        Try
            Dim settingsModel As SmartCopyModel = JsonConvert.DeserializeObject(Of SmartCopyModel)(GetSettingFromDatabase("SmartCopyDown"))
            vUserSettings.SmartCopyDownIntervals = settingsModel.Intervals
            vUserSettings.SmartCopyDownIntervalValue = settingsModel.InternalValues
            vUserSettings.SmartCopyDownRule = settingsModel.Rule
            vUserSettings.bSmartCopyDownSkip = settingsModel.Skip
            vUserSettings.bSmartCopyDownFormulas = settingsModel.Formulas
            vUserSettings.bSmartCopyDownValues = settingsModel.Values
            vUserSettings.bSmartCopyDownText = settingsModel.Text
            vUserSettings.SmartCopyDownOp = settingsModel.Op
            vUserSettings.SmartCopyDownValue = settingsModel.Value
            vUserSettings.bSmartCopyDownFormat = settingsModel.Format
            vUserSettings.bSmartCopyDownAdjust = settingsModel.Adjust
            vUserSettings.bSmartCopyDownShow = settingsModel.Show
            ' StopAtSum is read only for the down direction. The right-hand record shares
            ' SmartCopyModel but ignores this member.
            vUserSettings.bSmartCopyDownStopAtSum = settingsModel.StopAtSum
        Catch ex As Exception
            Logger.LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' The member list must match RetrieveSmartCopyDownSettings one for one. Otherwise a saved
    ''' value comes back into a different field, or not at all.
    ''' </summary>
    Public Sub SaveSmartCopyDownSettings(vUserSettings As cUserSettings)
        Try
            Dim settingsModel As New SmartCopyModel With {
                .Intervals = vUserSettings.SmartCopyDownIntervals,
                .InternalValues = vUserSettings.SmartCopyDownIntervalValue,
                .Rule = vUserSettings.SmartCopyDownRule,
                .Skip = vUserSettings.bSmartCopyDownSkip,
                .Formulas = vUserSettings.bSmartCopyDownFormulas,
                .Values = vUserSettings.bSmartCopyDownValues,
                .Text = vUserSettings.bSmartCopyDownText,
                .Op = vUserSettings.SmartCopyDownOp,
                .Value = vUserSettings.SmartCopyDownValue,
                .Format = vUserSettings.bSmartCopyDownFormat,
                .Adjust = vUserSettings.bSmartCopyDownAdjust,
                .Show = vUserSettings.bSmartCopyDownShow,
                .StopAtSum = vUserSettings.bSmartCopyDownStopAtSum
            }
            SerializeAndSaveSettingToDatabase("SmartCopyDown", settingsModel)
        Catch ex As Exception
            Logger.LogError(ex)
        End Try

    End Sub
    ''' <summary>
    ''' SmartFillModel serves both fill tools. This pair uses only the date members (StartDate,
    ''' EndDate, DateAvailable, DateUnit) plus the shared layout members, under the SmartFillDates
    ''' node.
    ''' </summary>
    Private Sub RetrieveSmartFillDatesSettings(vUserSettings As cUserSettings)
        Try
            Dim settingsModel As SmartFillModel = JsonConvert.DeserializeObject(Of SmartFillModel)(GetSettingFromDatabase("SmartFillDates"))
            vUserSettings.SmartFillDatesStartDate = settingsModel.StartDate
            vUserSettings.SmartFillDatesEndDate = settingsModel.EndDate
            vUserSettings.SmartFillDatesSettingAvailable = settingsModel.DateAvailable
            vUserSettings.SmartFillDatesDateUnit = settingsModel.DateUnit
            vUserSettings.bSmartFillDatesAcross = settingsModel.Across
            vUserSettings.SmartFillDatesSpacing = settingsModel.Spacing
            vUserSettings.bSmartFillDatesShow = settingsModel.Show
            vUserSettings.SmartFillDatesStyle = settingsModel.Style
        Catch ex As Exception
            Logger.LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Writes under SmartFillDates. The numeric members of the model are not set here, so each node
    ''' holds meaningful values only in its own tool's members.
    ''' </summary>
    Public Sub SaveSmartFillDatesSettings(vUserSettings As cUserSettings)
        Try
            Dim settingsModel As New SmartFillModel With {
                .StartDate = vUserSettings.SmartFillDatesStartDate,
                .EndDate = vUserSettings.SmartFillDatesEndDate,
                .DateAvailable = vUserSettings.SmartFillDatesSettingAvailable,
                .DateUnit = vUserSettings.SmartFillDatesDateUnit,
                .Across = vUserSettings.bSmartFillDatesAcross,
                .Spacing = vUserSettings.SmartFillDatesSpacing,
                .Show = vUserSettings.bSmartFillDatesShow,
                .Style = vUserSettings.SmartFillDatesStyle
            }
            SerializeAndSaveSettingToDatabase("SmartFillDates", settingsModel)
        Catch ex As Exception
            Logger.LogError(ex)
        End Try

    End Sub
    ''' <summary>
    ''' The numbers tool reads StartValue, EndValue, Interval and Type from its own SmartFillNumbers
    ''' node, so it never disturbs the dates record.
    ''' </summary>
    Private Sub RetrieveSmartFillNumbersSettings(vUserSettings As cUserSettings)
        Try
            Dim settingsModel As SmartFillModel = JsonConvert.DeserializeObject(Of SmartFillModel)(GetSettingFromDatabase("SmartFillNumbers"))
            vUserSettings.SmartFillNumbersStartValue = settingsModel.StartValue
            vUserSettings.SmartFillNumbersEndValue = settingsModel.EndValue
            vUserSettings.SmartFillNumbersInterval = settingsModel.Interval
            ' Type is held as an Integer in the model and cast back to DMStyleCategory. The save
            ' casts the other way, so the stored number is the enum's underlying value; for
            ' example, a member whose value is 2 is stored as 2 and comes back as that same
            ' member.
            vUserSettings.SmartFillNumbersType = CType(settingsModel.Type, DMStyleCategory)
            vUserSettings.bSmartFillNumbersAcross = settingsModel.Across
            vUserSettings.SmartFillNumbersSpacing = settingsModel.Spacing
            vUserSettings.bSmartFillNumbersShow = settingsModel.Show
            vUserSettings.SmartFillNumbersStyle = settingsModel.Style
        Catch ex As Exception
            Logger.LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Writes SmartFillNumbers. Type goes through CType to Integer, matching the cast on read.
    ''' </summary>
    Public Sub SaveSmartFillNumbersSettings(vUserSettings As cUserSettings)
        Try
            Dim settingsModel As New SmartFillModel With {
                .StartValue = vUserSettings.SmartFillNumbersStartValue,
                .EndValue = vUserSettings.SmartFillNumbersEndValue,
                .Interval = vUserSettings.SmartFillNumbersInterval,
                .Type = CType(vUserSettings.SmartFillNumbersType, Integer),
                .Across = vUserSettings.bSmartFillNumbersAcross,
                .Spacing = vUserSettings.SmartFillNumbersSpacing,
                .Show = vUserSettings.bSmartFillNumbersShow,
                .Style = vUserSettings.SmartFillNumbersStyle
            }
            SerializeAndSaveSettingToDatabase("SmartFillNumbers", settingsModel)
        Catch ex As Exception
            Logger.LogError(ex)
        End Try

    End Sub
    ''' <summary>
    ''' SmartFormulaModel holds a pair of axis values. The row tool keeps its formula rows in
    ''' AxisFormula and its reference rows in AxisReference, under SmartFmlaRowSpacing.
    ''' </summary>
    Private Sub RetrieveSmartFormulaRowSpacingSettings(vUserSettings As cUserSettings)
        Try
            Dim settingsModel As SmartFormulaModel = JsonConvert.DeserializeObject(Of SmartFormulaModel)(GetSettingFromDatabase("SmartFmlaRowSpacing"))
            vUserSettings.SmartFmlaRowSpacingFmlaRows = settingsModel.AxisFormula
            vUserSettings.SmartFmlaRowSpacingReferenceRows = settingsModel.AxisReference
            vUserSettings.bSmartFmlaRowSpacingShow = settingsModel.Show

        Catch ex As Exception
            Logger.LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Writes the row-spacing record. The column tool uses the same model under its own node, so
    ''' the two records never overwrite each other.
    ''' </summary>
    Public Sub SaveSmartFormulaRowSpacingSettings(vUserSettings As cUserSettings)
        Try
            Dim settingsModel As New SmartFormulaModel With {
                .AxisFormula = vUserSettings.SmartFmlaRowSpacingFmlaRows,
                .AxisReference = vUserSettings.SmartFmlaRowSpacingReferenceRows,
                .Show = vUserSettings.bSmartFmlaRowSpacingShow
            }
            SerializeAndSaveSettingToDatabase("SmartFmlaRowSpacing", settingsModel)
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The column counterpart of the row-spacing read, from the SmartFmlaColSpacing node.
    ''' AxisFormula becomes the formula columns and AxisReference the reference columns.
    ''' </summary>
    Private Sub RetrieveSmartFormulaColumnSpacingSettings(vUserSettings As cUserSettings)
        Try
            Dim settingsModel As SmartFormulaModel = JsonConvert.DeserializeObject(Of SmartFormulaModel)(GetSettingFromDatabase("SmartFmlaColSpacing"))
            vUserSettings.SmartFmlaColSpacingFmlaCols = settingsModel.AxisFormula
            vUserSettings.SmartFmlaColSpacingReferenceCols = settingsModel.AxisReference
            vUserSettings.bSmartFmlaColSpacingShow = settingsModel.Show
        Catch ex As Exception
            Logger.LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Writes the column-spacing record under SmartFmlaColSpacing, with the same member mapping as
    ''' the read.
    ''' </summary>
    Public Sub SaveSmartFormulaColumnSpacingSettings(vUserSettings As cUserSettings)
        Try
            Dim settingsModel As New SmartFormulaModel With {
                .AxisFormula = vUserSettings.SmartFmlaColSpacingFmlaCols,
                .AxisReference = vUserSettings.SmartFmlaColSpacingReferenceCols,
                .Show = vUserSettings.bSmartFmlaColSpacingShow
            }
            SerializeAndSaveSettingToDatabase("SmartFmlaColSpacing", settingsModel)
        Catch ex As Exception
            Logger.LogError(ex)
        End Try

    End Sub


    ''' <summary>
    ''' Reads the PasteRowColInfo node into six flags. LoadDefaultPasteRowColumnInfoSettings also
    ''' calls it alone to refresh just these flags.
    ''' </summary>
    Private Sub RetrievePasteRowColumnInfoSettings(vUserSettings As cUserSettings)
        Try
            Dim settingsModel As PasteRowColumnInfoModel = JsonConvert.DeserializeObject(Of PasteRowColumnInfoModel)(GetSettingFromDatabase("PasteRowColInfo"))
            vUserSettings.bPasteRowInfo = settingsModel.Rows
            vUserSettings.bPasteColInfo = settingsModel.Columns
            vUserSettings.bPasteRowColSize = settingsModel.Size
            vUserSettings.bPasteRowColHiddenState = settingsModel.Hidden
            vUserSettings.bPasteRowColGroupedState = settingsModel.Grouped
            vUserSettings.bPasteRowColInfoShow = settingsModel.Show
        Catch ex As Exception
            Logger.LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Writes the six paste flags under PasteRowColInfo, with the same member-to-field mapping as
    ''' the read.
    ''' </summary>
    Private Sub SavePasteRowColumnInfoSettings(vUserSettings As cUserSettings)
        Try
            Dim settingsModel As New PasteRowColumnInfoModel With {
                .Rows = vUserSettings.bPasteRowInfo,
                .Columns = vUserSettings.bPasteColInfo,
                .Size = vUserSettings.bPasteRowColSize,
                .Hidden = vUserSettings.bPasteRowColHiddenState,
                .Grouped = vUserSettings.bPasteRowColGroupedState,
                .Show = vUserSettings.bPasteRowColInfoShow
            }
            SerializeAndSaveSettingToDatabase("PasteRowColInfo", settingsModel)
        Catch ex As Exception
            Logger.LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' The settings kept one to a node, by the cUserSettings field each holds: the general ones (under
    ''' Spreadsheet Tools), AutoColor's (under the AutoColor product's names) and the undo settings.
    ''' The default is the one mReadWrite takes when a preferences file lacks the node, else the
    ''' AutoColor product's; with none (Nothing) the field keeps its own value.
    ''' </summary>
    Private ReadOnly GeneralSettings As (Node As String, Field As String, DefaultValue As Object)() = {
        (dmPaintBrushStyleNode, "DMPaintbrushStyle", Nothing), (dmSheetStyleNode, "SheetStyle", Nothing), (dmErrorMsgNode, "ErrorMsg", Nothing),
        (dmQuickMultiplyDefaultValueNode, "QuickMultiplyDefaultValue", DefaultQuickMultiplyValue),
        (dmQuickDivideDefaultValueNode, "QuickDivideDefaultValue", DefaultQuickDivideValue), (dmZoomIntervalNode, "ZoomInterval", Nothing),
        (dmClearConditionalFormatsNode, "bClearConditionalFormats", True), (dmSameNumFormatOnIncDecDecimalNode, "bSameNumFormatOnIncDecDecimal", True),
        (dmUseIfErrorNode, "bUseIfError", Nothing), (dmDisableF1, "bDisableF1", False), (dmBloatedXLBWarning, "bBloatedXLBWarning", True)}

    ''' <summary>
    ''' AutoColor nodes, read from RalroMex/AutoColor. bAutoColorBelreVoFormula defaults to True
    ''' exactly when the default auditable formula color is nonzero; a default color of 0 gives
    ''' False. These defaults are evaluated once, when the module's shared fields are initialized,
    ''' not on each load.
    ''' </summary>
    Private ReadOnly AutoColorSettings As (Node As String, Field As String, DefaultValue As Object)() = {
        (GaldaTro.mConst.dmRegAutoColorOn, "bAutoColorOn", GaldaTro.mConst.dmDefaultAutoColorOn),
        (GaldaTro.mConst.dmRegAutoColorHyperlinks, "bAutoColorHyperlinks", GaldaTro.mConst.dmDefaultAutoColorHyperlinks),
        (GaldaTro.mConst.dmRegAutoColorText, "bAutoColorText", GaldaTro.mConst.dmDefaultAutoColorText),
        (GaldaTro.mConst.dmRegAutoColorDates, "bAutoColorDate", GaldaTro.mConst.dmDefaultAutoColorDates),
        (GaldaTro.mConst.dmRegAutoColorBelreVoFormula, "bAutoColorBelreVoFormula", GaldaTro.mConst.dmDefaultAuditableBelreVoFormulaColor() <> 0),
        (GaldaTro.mConst.dmRegInputColor, "InputColor", GaldaTro.mConst.dmDefaultInputColor),
        (GaldaTro.mConst.dmRegPartialInputColor, "PartialInputColor", GaldaTro.mConst.dmDefaultPartialInputColor),
        (GaldaTro.mConst.dmRegFormulaColor, "FormulaColor", GaldaTro.mConst.dmDefaultFormulaColor),
        (GaldaTro.mConst.dmRegHyperlinkColor, "HyperLinkColor", GaldaTro.mConst.dmDefaultHyperLinkColor),
        (GaldaTro.mConst.dmRegWksLinkColor, "WksLinkColor", GaldaTro.mConst.dmDefaultWksLinkColor),
        (GaldaTro.mConst.dmRegWkbLinkColor, "WkbLinkColor", GaldaTro.mConst.dmDefaultWkbLinkColor),
        (GaldaTro.mConst.dmRegDummyNumberColor, "DummyNumberColor", GaldaTro.mConst.dmDefaultDummyNumberColor),
        (GaldaTro.mConst.dmRegContextLinkColor, "ContextLinkColor", GaldaTro.mConst.dmDefaultContextLinkColor),
        (GaldaTro.mConst.dmRegAuditableBelreVoFormulaColor, "AuditableBelreVoFormulaColor", GaldaTro.mConst.dmDefaultAuditableBelreVoFormulaColor()),
        (GaldaTro.mConst.dmRegOtherBelreVoFormulaColor, "OtherBelreVoFormulaColor", GaldaTro.mConst.dmDefaultOtherBelreVoFormulaColor())}

    ''' <summary>
    ''' Undo nodes, read from RalroMex/UndoRedo. Every entry names a default, so a node the store
    ''' doesn't give falls back to that default.
    ''' </summary>
    Private ReadOnly UndoRedoSettings As (Node As String, Field As String, DefaultValue As Object)() = {
        (dmUndoCellMaxNode, "UndoCellMax", GaldaTro.mConst.dmDefaultUndoCellMax), (dmUndoFontNameNode, "bUndoFontName", GaldaTro.mConst.dmDefaultUndoFontName),
        (dmUndoFontSizeNode, "bUndoFontSize", GaldaTro.mConst.dmDefaultUndoFontSize), (dmUndoFontColorNode, "bUndoFontColor", GaldaTro.mConst.dmDefaultUndoFontColor),
        (dmUndoFontStyleNode, "bUndoFontStyle", GaldaTro.mConst.dmDefaultUndoFontStyle), (dmUndoUnderlineNode, "bUndoUnderline", GaldaTro.mConst.dmDefaultUndoUnderline),
        (dmUndoStrikethroughNode, "bUndoStrikethrough", GaldaTro.mConst.dmDefaultUndoStrikethrough), (dmUndoScriptsNode, "bUndoScripts", GaldaTro.mConst.dmDefaultUndoScripts),
        (dmUndoHorizAlignNode, "bUndoHorizAlign", GaldaTro.mConst.dmDefaultUndoHorizAlign), (dmUndoVertAlignNode, "bUndoVertAlign", GaldaTro.mConst.dmDefaultUndoVertAlign),
        (dmUndoOrientationNode, "bUndoOrientation", GaldaTro.mConst.dmDefaultUndoOrientation), (dmUndoIndentsNode, "bUndoIndents", GaldaTro.mConst.dmDefaultUndoIndents),
        (dmUndoShrinkToFitNode, "bUndoShrinkToFit", GaldaTro.mConst.dmDefaultUndoShrinkToFit), (dmUndoWrapTextNode, "bUndoWrapText", GaldaTro.mConst.dmDefaultUndoWrapText),
        (dmUndoNumberFormatNode, "bUndoNumberFormat", GaldaTro.mConst.dmDefaultUndoNumberFormat), (dmUndoBordersNode, "bUndoBorders", GaldaTro.mConst.dmDefaultUndoBorders),
        (dmUndoCellColorNode, "bUndoCellColor", GaldaTro.mConst.dmDefaultUndoCellColor), (dmUndoFormulaNode, "bUndoFormula", GaldaTro.mConst.dmDefaultUndoFormula)}

    ''' <summary>
    ''' Each field from its node as vGetSetting reads it, else its default; a style by its name
    ''' among the styles already read.
    ''' </summary>
    Private Sub RetrieveValueSettings(vUserSettings As cUserSettings, vSettings As (Node As String, Field As String, DefaultValue As Object)(), vGetSetting As Func(Of String, String))
        ' For each entry: find the public field by name, take the store's text (or the default
        ' when the text is Nothing), and convert it to the field's type.
        For Each lSetting In vSettings
            Try
                ' GetField matches public fields by this exact, case-sensitive name. If none
                ' matches it returns Nothing, and the FieldType access below throws, which is
                ' logged for this entry alone.
                Dim lField = GetType(cUserSettings).GetField(lSetting.Field)
                ' Only a Nothing result falls back to the default. Any text the store does give is
                ' used as is, even text that won't convert.
                Dim lValue As Object = If(vGetSetting(lSetting.Node), lSetting.DefaultValue)
                ' Nothing here means neither the store nor the table supplied a value, so the
                ' field keeps its initial value.
                If lValue Is Nothing Then Continue For
                ' A cStyle field is resolved by name in vUserSettings.Styles, which must already
                ' be loaded. Any other type goes through Convert.ChangeType with the invariant
                ' culture, so "True" becomes the Boolean True, and for a numeric field "1.5" reads
                ' as one and a half in any locale.
                lField.SetValue(vUserSettings, If(lField.FieldType Is GetType(cStyle), vUserSettings.Styles.Item(CStr(lValue)),
                                                  Convert.ChangeType(lValue, lField.FieldType, Globalization.CultureInfo.InvariantCulture)))
            Catch ex As Exception
                ' A failure skips only this setting; the loop carries on with the next entry.
                Logger.LogError(ex)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Defaults are restored before loading, so the returned settings reflect the reset store
    ''' rather than the previous user values.
    ''' </summary>
    ''' <summary>
    ''' The user settings from the settings store: the styles first, as the tools' settings and the
    ''' toggles name them, then each tool's settings and the toggles. What the store can't give
    ''' keeps cUserSettings' own value.
    ''' </summary>
    Public Function LoadUserSettingsFromDatabase() As cUserSettings
        ' Starts from a new cUserSettings, so a field not filled below holds the class's initial
        ' value, never a value from an earlier load.
        Dim vUserSettings As New cUserSettings
        ' The three RetrieveValueSettings calls below look cStyle fields up by name in this
        ' collection, so it has to be filled before them.
        vUserSettings.Styles = LoadStylesFromDatabase()
        ' Both collection loaders return an empty collection rather than Nothing when the store
        ' has nothing or fails.
        vUserSettings.TableStyles = LoadTableStylesFromDatabase()
        vUserSettings.RowColumnStyles = LoadRowColumnStylesFromDatabase()
        RetrieveSmartCopyRightSettings(vUserSettings)
        RetrieveSmartCopyDownSettings(vUserSettings)
        RetrieveSmartFillDatesSettings(vUserSettings)
        RetrieveSmartFillNumbersSettings(vUserSettings)
        RetrieveSmartFormulaRowSpacingSettings(vUserSettings)
        RetrieveSmartFormulaColumnSpacingSettings(vUserSettings)
        RetrievePasteRowColumnInfoSettings(vUserSettings)
        ' Three tables, three store paths: general values from Spreadsheet Tools, AutoColor values
        ' from RalroMex/AutoColor and undo values from RalroMex/UndoRedo.
        RetrieveValueSettings(vUserSettings, GeneralSettings, AddressOf GetSettingFromDatabase)
        RetrieveValueSettings(vUserSettings, AutoColorSettings, AddressOf GetAutoColorSettingFromDatabase)
        RetrieveValueSettings(vUserSettings, UndoRedoSettings, AddressOf GetUndoRedoSettingFromDatabase)
        ' Unlike the steps above, each toggle load assigns its result outright. A node that fails
        ' to deserialize, or deserializes to Nothing, sets the field to Nothing and replaces its
        ' initial value.
        vUserSettings.IndentToggle = LoadLongToggleFromDatabase("IndentToggle")
        vUserSettings.RightIndentToggle = LoadLongToggleFromDatabase("RightIndentToggle")
        vUserSettings.RowHeightToggle = LoadLongToggleFromDatabase("RowHeightToggle")
        vUserSettings.ColWidthToggle = LoadLongToggleFromDatabase("ColWidthToggle")
        vUserSettings.MyColorToggle1 = LoadLongToggleFromDatabase("MyColorToggle1")
        vUserSettings.MyColorToggle2 = LoadLongToggleFromDatabase("MyColorToggle2")
        vUserSettings.MyColorToggle3 = LoadLongToggleFromDatabase("MyColorToggle3")
        vUserSettings.MyColorToggle4 = LoadLongToggleFromDatabase("MyColorToggle4")
        vUserSettings.MyColorToggle5 = LoadLongToggleFromDatabase("MyColorToggle5")
        ' Style toggles come from the same Toggles path as the long toggles, each stored as the
        ' JSON of a cStyleToggle.
        vUserSettings.GeneralStyleToggle = LoadStyleToggleFromDatabase("GeneralStyleToggle")
        vUserSettings.CurrencyStyleToggle = LoadStyleToggleFromDatabase("CurrencyStyleToggle")
        vUserSettings.PercentStyleToggle = LoadStyleToggleFromDatabase("PercentStyleToggle")
        vUserSettings.MultipleStyleToggle = LoadStyleToggleFromDatabase("MultipleStyleToggle")
        vUserSettings.DateStyleToggle = LoadStyleToggleFromDatabase("DateStyleToggle")
        vUserSettings.BinaryStyleToggle = LoadStyleToggleFromDatabase("BinaryStyleToggle")
        vUserSettings.UnderlineStyleToggle = LoadStyleToggleFromDatabase("UnderlineStyleToggle")
        vUserSettings.CenterStyleToggle = LoadStyleToggleFromDatabase("CenterStyleToggle")
        vUserSettings.HAlignStyleToggle = LoadStyleToggleFromDatabase("HAlignStyleToggle")
        vUserSettings.VAlignStyleToggle = LoadStyleToggleFromDatabase("VAlignStyleToggle")
        vUserSettings.BorderStyleToggle = LoadStyleToggleFromDatabase("BorderStyleToggle")
        vUserSettings.CellColorStyleToggle = LoadStyleToggleFromDatabase("CellColorStyleToggle")
        ' Fills MyStyleToggle1 through MyStyleToggle15 by reflection. Each of those fifteen names
        ' must exist as a public field of cUserSettings. This loop has no Try, so a failed lookup
        ' propagates out of LoadUserSettingsFromDatabase.
        For i As Integer = 1 To 15
            GetType(cUserSettings).GetField("MyStyleToggle" & i).SetValue(vUserSettings, LoadStyleToggleFromDatabase("MyStyleToggle" & i))
        Next
        ' The table and row/column toggles use the generic loader with their own toggle types,
        ' also from the Toggles path.
        vUserSettings.MyTableStyleToggle1 = LoadTableStyleToggleFromDatabase("MyTableStyleToggle1")
        vUserSettings.MyTableStyleToggle2 = LoadTableStyleToggleFromDatabase("MyTableStyleToggle2")
        vUserSettings.MyTableStyleToggle3 = LoadTableStyleToggleFromDatabase("MyTableStyleToggle3")
        vUserSettings.MyTableStyleToggle4 = LoadTableStyleToggleFromDatabase("MyTableStyleToggle4")
        vUserSettings.MyTableStyleToggle5 = LoadTableStyleToggleFromDatabase("MyTableStyleToggle5")
        vUserSettings.RowStyleToggle1 = LoadRowColumnStyleToggleFromDatabase("RowStyleToggle1")
        vUserSettings.ColumnStyleToggle1 = LoadRowColumnStyleToggleFromDatabase("ColumnStyleToggle1")
        Return vUserSettings
    End Function

    ''' <summary>
    ''' The paste row and column info settings as the settings store gives them: its defaults
    ''' until the user saves his own.
    ''' </summary>
    Friend Sub LoadDefaultPasteRowColumnInfoSettings(vUserSettings As cUserSettings)
        RetrievePasteRowColumnInfoSettings(vUserSettings)
    End Sub

    ''' <summary>
    ''' RestoreDefaults runs first so the load reads the reset store and not the user's previous
    ''' values.
    ''' </summary>
    Public Function RestoreDefaultsAndLoadSettings() As cUserSettings
        RestoreDefaults()
        Return LoadUserSettingsFromDatabase()
    End Function

    ''' <summary>
    ''' Resets whole sections: the tools, the modeling pack, AutoColor, UndoRedo and the Excel
    ''' hotkey actions. Under FastTrack only the XLBMaxSize node is reset; the rest of that section
    ''' is left as it is.
    ''' </summary>
    Public Sub RestoreDefaults()
        OnlineSettings.RestoreDefaults("RalroMex/Spreadsheet Tools")
        OnlineSettings.RestoreDefaults("RalroMex/ModelingToolPack")
        OnlineSettings.RestoreDefaults("RalroMex/AutoColor")
        OnlineSettings.RestoreDefaults("RalroMex/UndoRedo")
        OnlineSettings.RestoreSingleDefault("RalroMex/FastTrack", "XLBMaxSize")
        OnlineSettings.RestoreDefaults("RalroMex/Hotkeys/Excel/Actions")

    End Sub

#End Region

#Region "Save settings to the database"

    ''' <summary>
    ''' Writes one plain value under RalroMex/Spreadsheet Tools, the section GetSettingFromDatabase
    ''' reads. Tool records and general values therefore share one section, told apart only by node
    ''' name.
    ''' </summary>
    Private Sub SaveSettingToDatabase(vNodeName As String, vValue As String)
        SaveValueToDatabase("RalroMex/Spreadsheet Tools", vNodeName, vValue)
    End Sub

    ''' <summary>
    ''' AutoColor values go to the path GetAutoColorSettingFromDatabase reads.
    ''' </summary>
    Private Sub SaveAutoColorSettingToDatabase(vNodeName As String, vValue As String)
        SaveValueToDatabase("RalroMex/AutoColor", vNodeName, vValue)
    End Sub

    ''' <summary>
    ''' Undo values go to the path GetUndoRedoSettingFromDatabase reads.
    ''' </summary>
    Private Sub SaveUndoRedoSettingToDatabase(vNodeName As String, vValue As String)
        SaveValueToDatabase("RalroMex/UndoRedo", vNodeName, vValue)
    End Sub

    ''' <summary>
    ''' Stores toggle text that is already serialized. The Object overload below serializes first
    ''' and then calls this one.
    ''' </summary>
    Private Sub SaveToggleToDatabase(vNodeName As String, vValue As String)
        SaveValueToDatabase("RalroMex/Spreadsheet Tools/Toggles", vNodeName, vValue)
    End Sub

    ''' <summary>
    ''' Marks a node deleted by overwriting its value with the text Deleted. IsDeletedValue checks
    ''' for exactly this text, so the two must agree.
    ''' </summary>
    Private Sub SaveDeletedValueToDatabase(vPath As String, vNodeName As String)
        SaveValueToDatabase(vPath, vNodeName, "Deleted")
    End Sub

    ''' <summary>
    ''' The single write path to OnlineSettings for every save in this module except the style
    ''' writes.
    ''' </summary>
    Private Sub SaveValueToDatabase(vPath As String, vNodeName As String, vValue As String)
        OnlineSettings.SetValue(vPath, vNodeName, vValue)
    End Sub

    ''' <summary>
    ''' Style writes go through StyleFixConnector, while LoadStylesFromDatabase reads the same path
    ''' back through OnlineSettings.
    ''' </summary>
    Private Sub SaveStyleToDatabase(vPath As String, vNodeName As String, vValue As String)

        StyleFixConnector.SetValue(vPath, vNodeName, vValue)
    End Sub

    ''' <summary>
    ''' Hotkey actions are written under RalroMex/Hotkeys/Excel/Actions, the section RestoreDefaults
    ''' also resets.
    ''' </summary>
    Private Sub SaveActionToDatabase(vNodeName As String, vValue As String)
        SaveValueToDatabase("RalroMex/Hotkeys/Excel/Actions", vNodeName, vValue)
    End Sub

    ''' <summary>
    ''' Overload for any toggle object: it serializes the object to JSON and passes the text on. A
    ''' String argument would bind to the other overload and be stored unencoded, so callers pass
    ''' the toggle object itself.
    ''' </summary>
    Private Sub SaveToggleToDatabase(vNodeName As String, vToggle As Object)
        Try
            Dim toggleJson As String = JsonConvert.SerializeObject(vToggle)
            ' toggleJson is typed String, so this call binds to the String overload and the text
            ' is not serialized a second time.
            If toggleJson IsNot Nothing Then SaveToggleToDatabase(vNodeName, toggleJson)
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Saves the toggle, then sets the matching hotkey action's FriendlyName to the toggle's
    ''' friendly name and stores the action.
    ''' </summary>
    Private Sub SaveToggleToDatabaseAndUpdateAction(vNodeName As String, vToggleFriendlyName As String, vToggle As Object)
        Try
            ' The toggle is written before the action lookup. If the lookup or the action save
            ' throws, the toggle stays saved and only the action update is lost and logged.
            SaveToggleToDatabase(vNodeName, vToggle)
            ' Because the action name is based on the FriendlyName, we have to do the hotkeys lookup by action ID first,
            ' then save the updated action.
            Const groupName As String = "RalroMexExcel.Apply"
            ' For example, a node name of "Bold" gives the action ID "RalroMexExcel.ApplyBold".
            Dim actionId As String = groupName & vNodeName
            Dim action As DMVBLibB.ActionModel = HotkeyData.GetActionByActionID(actionId)
            action.FriendlyName = vToggleFriendlyName
            ' The action is stored as JSON under the Name it has after FriendlyName was set on the
            ' fetched object.
            SaveActionToDatabase(action.Name, JsonConvert.SerializeObject(action))
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Writes each style as JSON under Styles, keyed by its FriendlyName. Two styles with the same
    ''' friendly name write to one node, and the later one in the collection wins.
    ''' </summary>
    Private Sub SaveStylesToDatabase(vUserSettings As cUserSettings)
        If vUserSettings Is Nothing Then
            Logger.LogError("No user settings object was passed into this function. Exiting.")
            Exit Sub
        End If

        ' Loop through all styles
        For i As Integer = 1 To vUserSettings.Styles.Count
            ' Each style has its own Try, so one that fails to serialize or save is logged and the
            ' rest are still written. The collection is indexed from 1 to Count.
            Try
                Dim style As cStyle = vUserSettings.Styles.Item(i)
                Dim styleJson As String = JsonConvert.SerializeObject(style)
                SaveStyleToDatabase("RalroMex/Spreadsheet Tools/Styles", style.FriendlyName, styleJson)
            Catch ex As Exception
                Logger.LogError(ex)
            End Try

        Next
    End Sub

    ''' <summary>
    ''' Marks each style deleted under its FriendlyName, the key SaveStylesToDatabase writes under.
    ''' One Try wraps the whole loop, so the first exception ends it and later styles in the list
    ''' stay unmarked.
    ''' </summary>
    Public Sub SaveDeletedStylesToDatabase(vDeletedStyles As List(Of cStyle))
        Try
            For Each deletedStyle As cStyle In vDeletedStyles
                SaveDeletedValueToDatabase("RalroMex/Spreadsheet Tools/Styles", deletedStyle.FriendlyName)
            Next
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Table styles are keyed by Name, not FriendlyName, in their own TableStyles section.
    ''' </summary>
    Public Sub SaveDeletedTableStylesToDatabase(vDeletedStyles As List(Of StyleBase))
        SaveDeletedTableOrRowColumnStylesToDatabase(vDeletedStyles, "RalroMex/Spreadsheet Tools/TableStyles")
    End Sub

    Public Sub SaveDeletedRowColumnStylesToDatabase(vDeletedStyles As List(Of StyleBase))
        SaveDeletedTableOrRowColumnStylesToDatabase(vDeletedStyles, "RalroMex/Spreadsheet Tools/RowColumnStyles")
    End Sub

    ''' <summary>
    ''' Marks table or row/column styles deleted under the given path. As with plain styles, a
    ''' single Try covers the whole loop.
    ''' </summary>
    Public Sub SaveDeletedTableOrRowColumnStylesToDatabase(vDeletedStyles As List(Of StyleBase), vDatabasePath As String)
        Try
            For Each deletedStyle As StyleBase In vDeletedStyles
                SaveDeletedValueToDatabase(vDatabasePath, deletedStyle.Name)
            Next
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Table styles go to the TableStyles section, which LoadTableStylesFromDatabase reads back.
    ''' </summary>
    Private Sub SaveTableStylesToDatabase(vUserSettings As cUserSettings)
        SaveTableOrRowColumnStyleToDatabase(vUserSettings.TableStyles, "RalroMex/Spreadsheet Tools/TableStyles")
    End Sub

    Private Sub SaveRowColumnStylesToDatabase(vUserSettings As cUserSettings)
        SaveTableOrRowColumnStyleToDatabase(vUserSettings.RowColumnStyles, "RalroMex/Spreadsheet Tools/RowColumnStyles")
    End Sub

    ''' <summary>
    ''' A Nothing collection is logged and nothing is written. Otherwise each style is written as
    ''' JSON under its Name, each in its own Try.
    ''' </summary>
    Private Sub SaveTableOrRowColumnStyleToDatabase(vStyles As StyleBaseCollection, vDatabasePath As String)
        If vStyles Is Nothing Then
            Logger.LogError("No user settings object was passed into this function. Exiting.")
            Exit Sub
        End If

        ' Loop through all styles
        For i As Integer = 1 To vStyles.Count
            Try
                Dim style As StyleBase = vStyles.Item(i)
                Dim styleJson As String = JsonConvert.SerializeObject(style)
                If styleJson IsNot Nothing Then
                    SaveValueToDatabase(vDatabasePath, style.Name, styleJson)
                Else
                    Throw New Exception("Serialized value is Nothing.")
                End If
            Catch ex As Exception
                Logger.LogError(ex)
            End Try
        Next
    End Sub

#End Region

#Region "Retrieve settings from the database"

    ''' <summary>
    ''' All tool records and general values are read from this one section; the node name selects
    ''' which.
    ''' </summary>
    Private Function GetSettingFromDatabase(vNodeName As String) As String
        Return GetValueFromDatabase("RalroMex/Spreadsheet Tools", vNodeName)
    End Function

    Private Function GetAutoColorSettingFromDatabase(vNodeName As String) As String
        Return GetValueFromDatabase("RalroMex/AutoColor", vNodeName)
    End Function

    Private Function GetUndoRedoSettingFromDatabase(vNodeName As String) As String
        Return GetValueFromDatabase("RalroMex/UndoRedo", vNodeName)
    End Function

    ''' <summary>
    ''' The single read path from OnlineSettings for plain values. The collection and toggle loaders
    ''' call OnlineSettings directly.
    ''' </summary>
    Private Function GetValueFromDatabase(vPath As String, vNodeName As String) As String
        Return OnlineSettings.GetValue(vPath, vNodeName)
    End Function

    ''' <summary>
    ''' Shared by every Save method for the tool records. A serialization or save failure is logged
    ''' here and the caller sees no exception.
    ''' </summary>
    Private Sub SerializeAndSaveSettingToDatabase(vNodeName As String, vObject As Object)
        Try
            Dim serializedString As String = JsonConvert.SerializeObject(vObject)
            SaveSettingToDatabase(vNodeName, serializedString)
        Catch ex As Exception
            Logger.LogError(ex)
        End Try


    End Sub

    ''' <summary>
    ''' An ordinal, case-sensitive match against the marker that SaveDeletedValueToDatabase writes.
    ''' A Nothing value throws, which the loaders' per-entry Try turns into a skipped entry.
    ''' </summary>
    Private Function IsDeletedValue(vValue As String) As Boolean
        Return vValue.Equals("Deleted")
    End Function

    ''' <summary>
    ''' Reads a cLongToggle from the Toggles section. A failure is logged and gives Nothing, which
    ''' LoadUserSettingsFromDatabase stores as is.
    ''' </summary>
    Private Function LoadLongToggleFromDatabase(vNodeName As String) As cLongToggle
        Try
            Dim serializedToggle As String = OnlineSettings.GetValue("RalroMex/Spreadsheet Tools/Toggles", vNodeName)
            Return JsonConvert.DeserializeObject(Of cLongToggle)(serializedToggle)
        Catch ex As Exception
            Logger.LogError(ex)
            Return Nothing
        End Try


    End Function

    ''' <summary>
    ''' Table styles come from their own section, deserialized as cTableStyle.
    ''' </summary>
    Private Function LoadTableStylesFromDatabase() As StyleBaseCollection
        Return LoadTableOrRowColumnStylesFromDatabase(Of cTableStyle)("RalroMex/Spreadsheet Tools/TableStyles")
    End Function

    Private Function LoadRowColumnStylesFromDatabase() As StyleBaseCollection
        Return LoadTableOrRowColumnStylesFromDatabase(Of cRowColumnStyle)("RalroMex/Spreadsheet Tools/RowColumnStyles")
    End Function

    ''' <summary>
    ''' Builds a sorted collection of T from every node in the section, skipping nodes marked
    ''' Deleted. It never returns Nothing: an empty section, or a failure outside the per-entry
    ''' loop, gives an empty collection.
    ''' </summary>
    Private Function LoadTableOrRowColumnStylesFromDatabase(Of T As StyleBase)(vDatabasePath As String) As StyleBaseCollection
        Try
            Dim styles As New StyleBaseCollection
            Dim settings As SettingList = OnlineSettings.GetSettings(vDatabasePath)
            ' An empty section is still reported through Logger.LogError before the empty
            ' collection is returned.
            If settings.Count = 0 Then
                Logger.LogError("No table or row/column style information was retrieved from the database.")
                Return styles
            End If
            For Each setting As Setting In settings
                Try
                    ' The deleted marker is skipped before deserializing, since the text Deleted
                    ' is not a serialized T.
                    If IsDeletedValue(setting.Value) Then Continue For
                    ' An entry that fails to deserialize is dropped without logging, and the
                    ' remaining entries still load.
                    styles.Add(JsonConvert.DeserializeObject(Of T)(setting.Value))
                Catch ex As Exception
                    ' Ignore whatever error I get
                End Try
            Next
            styles.Sort()
            Return styles
        Catch ex As Exception
            Logger.LogError(ex)
            Return New StyleBaseCollection
        End Try
    End Function
    Private Function LoadTableStyleToggleFromDatabase(vNodeName As String) As cTableStyleToggle
        Return LoadTableOrRowColumnStyleToggleFromDatabase(Of cTableStyleToggle)(vNodeName)
    End Function

    Private Function LoadRowColumnStyleToggleFromDatabase(vNodeName As String) As cRowColumnStyleToggle
        Return LoadTableOrRowColumnStyleToggleFromDatabase(Of cRowColumnStyleToggle)(vNodeName)
    End Function

    ''' <summary>
    ''' Generic toggle read for the table and row/column toggle types. On failure, Return Nothing
    ''' yields T's default value.
    ''' </summary>
    Private Function LoadTableOrRowColumnStyleToggleFromDatabase(Of T)(vNodeName As String) As T
        Try
            Dim serializedToggle As String = OnlineSettings.GetValue("RalroMex/Spreadsheet Tools/Toggles", vNodeName)
            Return JsonConvert.DeserializeObject(Of T)(serializedToggle)
        Catch ex As Exception
            Logger.LogError(ex)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' The same pattern as the table loader, but for cStyle into cStyles. Deleted markers and
    ''' unreadable entries are skipped, and the result is never Nothing.
    ''' </summary>
    Private Function LoadStylesFromDatabase() As cStyles
        Try
            Dim styles As New cStyles
            Dim settings As SettingList = OnlineSettings.GetSettings("RalroMex/Spreadsheet Tools/Styles")
            If settings.Count = 0 Then
                Logger.LogError("No style information was retrieved from the database.")
                Return styles
            End If
            For Each setting As Setting In settings
                Try
                    If IsDeletedValue(setting.Value) Then Continue For
                    styles.Add(JsonConvert.DeserializeObject(Of cStyle)(setting.Value))
                Catch ex As Exception
                    ' Ignore whatever error I get
                End Try
            Next
            styles.Sort()
            Return styles
        Catch ex As Exception
            Logger.LogError(ex)
            Return New cStyles
        End Try
    End Function

    ''' <summary>
    ''' Reads a cStyleToggle from the Toggles section. A failure is logged and gives Nothing, which
    ''' the caller assigns to the field.
    ''' </summary>
    Private Function LoadStyleToggleFromDatabase(vNodeName As String) As cStyleToggle
        Try
            Dim serializedToggle As String = OnlineSettings.GetValue("RalroMex/Spreadsheet Tools/Toggles", vNodeName)
            Return JsonConvert.DeserializeObject(Of cStyleToggle)(serializedToggle)
        Catch ex As Exception
            Logger.LogError(ex)
            Return Nothing
        End Try
    End Function

#End Region


End Module
