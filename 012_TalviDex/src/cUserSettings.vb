' Holds every user setting as a public field: the plain styles, the table and row/column style
' lists, the toggles that cycle through styles or numbers, and the values of the smart fill, smart
' copy, undo and colour options. Construction creates empty style lists and reads the modelling
' tools' settings. Copy gives the settings window an editable copy whose lists and toggles are its
' own, matched by name to the copy's entries. GetSmartFillDateValue picks saved or default dates,
' and GetUseIfError gates bUseIfError on the host version.
Imports EvtaTra

Partial Friend Class cUserSettings

    ''' <summary>
    ''' Keyed by FriendlyName; Copy matches the style toggles' entries against the copy's list by
    ''' that name.
    ''' </summary>
    Public Styles As cStyles
    ''' <summary>
    ''' Lists of StyleBase objects; Copy gives the copy its own StyleBase.Copy of each entry.
    ''' </summary>
    Public TableStyles As StyleBaseCollection
    Public RowColumnStyles As StyleBaseCollection
    Public DMPaintbrushStyle As cStyle
    Public SheetStyle As cStyle
    Public ErrorMsg As String
    Public QuickMultiplyDefaultValue As Integer
    Public QuickDivideDefaultValue As Integer
    Public ZoomInterval As Integer
    ''' <summary>
    ''' Nothing when mDOM.oDMXLLib is Nothing at construction.
    ''' </summary>
    Public ModelingToolsUserSettings As GaldaTro.AtlasSettings.ModelingToolsUserSettingsModel
    Public bClearConditionalFormats As Boolean
    Public bSameNumFormatOnIncDecDecimal As Boolean
    Public bDisableF1 As Boolean
    Public bBloatedXLBWarning As Boolean
    Public bUseIfError As Boolean
    Public bAutoColorOn As Boolean
    Public bAutoColorHyperlinks As Boolean
    Public bAutoColorText As Boolean
    Public bAutoColorDate As Boolean
    Public bAutoColorBelreVoFormula As Boolean
    Public InputColor As Integer
    Public FormulaColor As Integer
    Public WksLinkColor As Integer
    Public WkbLinkColor As Integer
    Public HyperLinkColor As Integer
    Public PartialInputColor As Integer
    Public DummyNumberColor As Integer
    Public AuditableBelreVoFormulaColor As Integer
    Public OtherBelreVoFormulaColor As Integer
    Public ContextLinkColor As Integer
    Public UndoCellMax As Integer
    Public bUndoFontName As Boolean
    Public bUndoFontSize As Boolean
    Public bUndoFontColor As Boolean
    Public bUndoFontStyle As Boolean
    Public bUndoUnderline As Boolean
    Public bUndoStrikethrough As Boolean
    Public bUndoScripts As Boolean
    Public bUndoHorizAlign As Boolean
    Public bUndoVertAlign As Boolean
    Public bUndoOrientation As Boolean
    Public bUndoIndents As Boolean
    Public bUndoShrinkToFit As Boolean
    Public bUndoWrapText As Boolean
    Public bUndoNumberFormat As Boolean
    Public bUndoBorders As Boolean
    Public bUndoCellColor As Boolean
    Public bUndoFormula As Boolean
    Public SmartCopyRightIntervals As String
    Public SmartCopyRightIntervalValue As Integer
    Public SmartCopyRightRule As String
    Public bSmartCopyRightSkip As Boolean
    Public bSmartCopyRightFormulas As Boolean
    Public bSmartCopyRightValues As Boolean
    Public bSmartCopyRightText As Boolean
    Public SmartCopyRightOp As String
    Public SmartCopyRightValue As String
    Public bSmartCopyRightFormat As Boolean
    Public bSmartCopyRightAdjust As Boolean
    Public bSmartCopyRightShow As Boolean
    Public SmartCopyDownIntervals As String
    Public SmartCopyDownIntervalValue As Integer
    Public SmartCopyDownRule As String
    Public bSmartCopyDownSkip As Boolean
    Public bSmartCopyDownFormulas As Boolean
    Public bSmartCopyDownValues As Boolean
    Public bSmartCopyDownText As Boolean
    Public SmartCopyDownOp As String
    Public SmartCopyDownValue As String
    Public bSmartCopyDownFormat As Boolean
    Public bSmartCopyDownAdjust As Boolean
    Public bSmartCopyDownShow As Boolean
    Public bSmartCopyDownStopAtSum As Boolean
    ''' <summary>
    ''' GetSmartFillDateValue returns the two dates below only when this is True and
    ''' SmartFillDatesDateUnit matches the unit asked for.
    ''' </summary>
    Public SmartFillDatesSettingAvailable As Boolean
    Public SmartFillDatesStartDate As Date
    Public SmartFillDatesEndDate As Date
    Public SmartFillDatesDateUnit As String
    Public SmartFillDatesStyle As cStyle
    Public bSmartFillDatesAcross As Boolean
    Public SmartFillDatesSpacing As Integer
    Public bSmartFillDatesShow As Boolean
    Public SmartFillNumbersStartValue As Integer
    Public SmartFillNumbersEndValue As Integer
    Public SmartFillNumbersInterval As Integer
    Public SmartFillNumbersType As mConst.DMStyleCategory
    Public SmartFillNumbersStyle As cStyle
    Public SmartFillNumbersSpacing As Integer
    Public bSmartFillNumbersAcross As Boolean
    Public bSmartFillNumbersShow As Boolean
    Public SmartFmlaRowSpacingFmlaRows As Integer
    Public SmartFmlaRowSpacingReferenceRows As Integer
    Public bSmartFmlaRowSpacingShow As Boolean
    Public SmartFmlaColSpacingFmlaCols As Integer
    Public SmartFmlaColSpacingReferenceCols As Integer
    Public bSmartFmlaColSpacingShow As Boolean
    Public bPasteRowInfo As Boolean
    Public bPasteColInfo As Boolean
    Public bPasteRowColSize As Boolean
    Public bPasteRowColHiddenState As Boolean
    Public bPasteRowColGroupedState As Boolean
    Public bPasteRowColInfoShow As Boolean
    ''' <summary>
    ''' Every toggle field from here on is rebuilt for a copy by the reflection loop in Copy, chosen
    ''' by its type. A field left Nothing stays Nothing.
    ''' </summary>
    Public IndentToggle As cLongToggle
    Public RightIndentToggle As cLongToggle
    Public RowHeightToggle As cLongToggle
    Public ColWidthToggle As cLongToggle
    Public MyColorToggle1 As cLongToggle
    Public MyColorToggle2 As cLongToggle
    Public MyColorToggle3 As cLongToggle
    Public MyColorToggle4 As cLongToggle
    Public MyColorToggle5 As cLongToggle
    Public GeneralStyleToggle As cStyleToggle
    Public CurrencyStyleToggle As cStyleToggle
    Public PercentStyleToggle As cStyleToggle
    Public MultipleStyleToggle As cStyleToggle
    Public DateStyleToggle As cStyleToggle
    Public BinaryStyleToggle As cStyleToggle
    Public UnderlineStyleToggle As cStyleToggle
    Public CenterStyleToggle As cStyleToggle
    Public HAlignStyleToggle As cStyleToggle
    Public VAlignStyleToggle As cStyleToggle
    Public BorderStyleToggle As cStyleToggle
    Public CellColorStyleToggle As cStyleToggle
    Public MyStyleToggle1 As cStyleToggle
    Public MyStyleToggle2 As cStyleToggle
    Public MyStyleToggle3 As cStyleToggle
    Public MyStyleToggle4 As cStyleToggle
    Public MyStyleToggle5 As cStyleToggle
    Public MyStyleToggle6 As cStyleToggle
    Public MyStyleToggle7 As cStyleToggle
    Public MyStyleToggle8 As cStyleToggle
    Public MyStyleToggle9 As cStyleToggle
    Public MyStyleToggle10 As cStyleToggle
    Public MyStyleToggle11 As cStyleToggle
    Public MyStyleToggle12 As cStyleToggle
    Public MyStyleToggle13 As cStyleToggle
    Public MyStyleToggle14 As cStyleToggle
    Public MyStyleToggle15 As cStyleToggle
    Public MyTableStyleToggle1 As cTableStyleToggle
    Public MyTableStyleToggle2 As cTableStyleToggle
    Public MyTableStyleToggle3 As cTableStyleToggle
    Public MyTableStyleToggle4 As cTableStyleToggle
    Public MyTableStyleToggle5 As cTableStyleToggle
    Public RowStyleToggle1 As cRowColumnStyleToggle
    Public ColumnStyleToggle1 As cRowColumnStyleToggle

    Public Sub New()
        Class_Initialize_Renamed()
    End Sub

    ''' <summary>
    ''' Starts with empty style collections, which the settings' readers fill, and the modelling
    ''' tools' settings as the Excel library reads them (GaldaTro's ModelingTools).
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        Styles = New cStyles
        TableStyles = New StyleBaseCollection
        RowColumnStyles = New StyleBaseCollection
        ' The ?. operators let construction go on without the Excel library: then LoadUserSettings
        ' is not called and ModelingToolsUserSettings stays Nothing.
        Dim lModelingTools = mDOM.oDMXLLib?.ModelingToolsSettings
        lModelingTools?.LoadUserSettings()
        ModelingToolsUserSettings = lModelingTools?.ModelingToolsUserSettings
    End Sub

    Public Function GetSmartFillDateValue(vUnit As String, vGetStartDate As Boolean) As Date
        ' Example: with a saved unit of "Month" and a request for "Year", the saved dates are
        ' ignored and SmartFillDefaultStartDate or SmartFillDefaultEndDate is asked for "Year"
        ' instead.
        If (SmartFillDatesSettingAvailable And (SmartFillDatesDateUnit = vUnit)) Then
            If vGetStartDate Then
                Return SmartFillDatesStartDate
            Else
                Return SmartFillDatesEndDate
            End If
        Else
            If vGetStartDate Then
                Return SmartFillDefaultStartDate(vUnit)
            Else
                Return SmartFillDefaultEndDate(vUnit)
            End If
        End If
    End Function

    Public Function GetUseIfError() As Boolean

        ' A host version below 12 gives False whatever bUseIfError holds.
        If mDOM.HostApp.Version >= 12 Then
            Return bUseIfError
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' A copy for the user settings window to edit: its own lists of styles, of table and
    ''' row/column styles (StyleBase.Copy: their part styles are the copy's) and its own toggles,
    ''' which hold the copy's entries of the same names. The styles themselves and the other values
    ''' are shared until one is replaced.
    ''' </summary>
    Public Function Copy() As cUserSettings
        ' The shallow clone shares every field with the original; the lines below replace the
        ' lists and toggles so that edits to them don't reach the original.
        Dim lCopy As cUserSettings = CType(MemberwiseClone(), cUserSettings)
        ' Styles is replaced before the other lists are copied, so the table and row/column copies
        ' and the toggles below resolve names against the copy's own list.
        lCopy.Styles = New cStyles
        For Each lStyle As cStyle In Styles
            lCopy.Styles.Add(lStyle)
        Next
        lCopy.TableStyles = CopyStyles(TableStyles, lCopy)
        lCopy.RowColumnStyles = CopyStyles(RowColumnStyles, lCopy)
        ' GetFields returns the public fields, so every toggle field is visited without being
        ' named. Values are read from Me and written to lCopy.
        For Each lField In GetType(cUserSettings).GetFields()
            ' Late binding on the Object lets the same code read Name, Styles, Settings or
            ' LookFors from each toggle type.
            Dim lToggle As Object = lField.GetValue(Me)
            ' cStyleToggle is tested first. A style whose name isn't in the copy's Styles is
            ' dropped from the new toggle.
            If TypeOf lToggle Is cStyleToggle Then
                Dim lStyles As New cStyles
                For Each lStyle As cStyle In lToggle.Styles
                    If lCopy.Styles.Item(lStyle.FriendlyName) IsNot Nothing Then lStyles.Add(lCopy.Styles.Item(lStyle.FriendlyName))
                Next
                lField.SetValue(lCopy, New cStyleToggle(lToggle.Name, lToggle.AccessLevel, lStyles))
            ElseIf TypeOf lToggle Is StyleToggleBase Then
                Dim lFrom As StyleBaseCollection = If(TypeOf lToggle Is cTableStyleToggle, lCopy.TableStyles, lCopy.RowColumnStyles)
                Dim lStyles As New StyleBaseCollection
                For Each lStyle As StyleBase In lToggle.Styles
                    If lFrom.Item(lStyle.Name) IsNot Nothing Then lStyles.Add(lFrom.Item(lStyle.Name))
                Next
                ' CObj gives the If operator a common result type, Object, for the two different
                ' toggle classes.
                lField.SetValue(lCopy, If(TypeOf lToggle Is cTableStyleToggle, New cTableStyleToggle(lStyles, lToggle), CObj(New cRowColumnStyleToggle(lStyles, lToggle))))
            ElseIf TypeOf lToggle Is cLongToggle Then
                ' Number toggles get new Settings and LookFors collections holding the same
                ' values, so changing the copy's lists leaves the original's alone.
                Dim lValues As New cLongToggle With {.Name = lToggle.Name, .AccessLevel = lToggle.AccessLevel}
                For Each lValue In lToggle.Settings
                    lValues.Settings.Add(lValue)
                Next
                For Each lValue In lToggle.LookFors
                    lValues.LookFors.Add(lValue)
                Next
                lField.SetValue(lCopy, lValues)
            End If
        Next
        Return lCopy
    End Function

    ''' <summary>
    ''' Each StyleBase.Copy is given the copy's settings; cTableStyle.Copy, for one, takes its part
    ''' styles by name from them. The order of the source list is kept.
    ''' </summary>
    Private Shared Function CopyStyles(ByVal vStyles As StyleBaseCollection, ByVal vCopy As cUserSettings) As StyleBaseCollection
        Dim lStyles As New StyleBaseCollection
        For Each lStyle As StyleBase In vStyles
            lStyles.Add(lStyle.Copy(vCopy))
        Next
        Return lStyles
    End Function
End Class
