''' <summary>
''' These strings are node and field names in stored settings; changing a value leaves settings
''' saved under the old name unmatched.
''' </summary>
Module mReadWriteConst
#Region "Nodes For Main XLB"
	''' <summary>
	''' The value carries a "DM" prefix and a lowercase "b" in "Paintbrush", unlike the constant's
	''' name. It is matched as written, so keep its spelling and casing even if the constant is
	''' renamed.
	''' </summary>
	Public Const dmPaintBrushStyleNode As String = "DMPaintbrushStyle"
	Public Const dmSheetStyleNode As String = "SheetStyle"
	Public Const dmErrorMsgNode As String = "ErrorMsg"
	''' <summary>
	''' This node and the QuickDivide one below form a matching pair. A new quick-operation default
	''' would follow the same "Quick...DefaultValue" pattern.
	''' </summary>
	Public Const dmQuickMultiplyDefaultValueNode As String = "QuickMultiplyDefaultValue"
	Public Const dmQuickDivideDefaultValueNode As String = "QuickDivideDefaultValue"
	Public Const dmZoomIntervalNode As String = "ZoomInterval"
	Public Const dmClearConditionalFormatsNode As String = "ClearConditionalFormats"
	Public Const dmSameNumFormatOnIncDecDecimalNode As String = "SameNumFormatOnIncDecDecimal"
	''' <summary>
	''' This constant and the next two lack the "Node" suffix, but they sit in the same group and
	''' are used the same way. Only the string value counts when settings are matched.
	''' </summary>
	Public Const dmTrainingModule As String = "TrainingModule"
	Public Const dmDisableF1 As String = "DisableF1"
    Public Const dmBloatedXLBWarning As String = "BloatedXLBWarning"
	Public Const dmUseIfErrorNode As String = "UseIfError"
#End Region

#Region "Nodes For UndoRedo XLB"
	''' <summary>
	''' Apart from UndoCellMax, each value names one cell attribute or the formula.
	''' </summary>
	Public Const dmUndoCellMaxNode As String = "UndoCellMax"
	''' <summary>
	''' The undo group has no prefix in its values. The style-toggle names further down always end
	''' in "StyleToggle", so values such as "Underline" and "UnderlineStyleToggle", or "CellColor"
	''' and "CellColorStyleToggle", never collide.
	''' </summary>
	Public Const dmUndoFontNameNode As String = "FontName"
	Public Const dmUndoFontSizeNode As String = "FontSize"
	Public Const dmUndoFontColorNode As String = "FontColor"
	Public Const dmUndoFontStyleNode As String = "FontStyle"
	Public Const dmUndoUnderlineNode As String = "Underline"
	Public Const dmUndoStrikethroughNode As String = "Strikethrough"
	Public Const dmUndoScriptsNode As String = "Scripts"
	Public Const dmUndoHorizAlignNode As String = "HorizAlign"
	Public Const dmUndoVertAlignNode As String = "VertAlign"
	Public Const dmUndoOrientationNode As String = "Orientation"
	Public Const dmUndoIndentsNode As String = "Indents"
	Public Const dmUndoShrinkToFitNode As String = "ShrinkToFit"
	Public Const dmUndoWrapTextNode As String = "WrapText"
	Public Const dmUndoNumberFormatNode As String = "NumberFormat"
	Public Const dmUndoBordersNode As String = "Borders"
	Public Const dmUndoCellColorNode As String = "CellColor"
	''' <summary>
	''' "Formula" is the only entry in this group that names cell content rather than an attribute
	''' of a cell.
	''' </summary>
	Public Const dmUndoFormulaNode As String = "Formula"
#End Region

#Region "Nodes For Smart Copy XLB"
	''' <summary>
	''' Right and Down are separate nodes, but only one dmSC field group is defined below. Both
	''' directions therefore draw their field names from that single set.
	''' </summary>
	Public Const dmSmartCopyRightNode As String = "SmartCopyRight"
	Public Const dmSmartCopyDownNode As String = "SmartCopyDown"
#End Region

#Region "Nodes For Smart Fill Date XLB"
	''' <summary>
	''' Dates, numbers, the two formula-spacing groups and paste row/column info each have one node
	''' name here and their own field group further down.
	''' </summary>
	Public Const dmSmartFillDatesNode As String = "SmartFillDates"
#End Region

#Region "Nodes For Smart Fill Numbers"
	Public Const dmSmartFillNumbersNode As String = "SmartFillNumbers"
#End Region

#Region "Nodes For Smart Formula Row Spacing XLB"
	Public Const dmSmartFmlaRowSpacingNode As String = "SmartFmlaRowSpacing"
#End Region

#Region "Nodes For Smart Formula Column Spacing XLB"
	Public Const dmSmartFmlaColSpacingNode As String = "SmartFmlaColSpacing"
#End Region

#Region "Nodes for Paste Row Col Info XLB"
	Public Const dmPasteRowColInfoNode As String = "PasteRowColInfo"
#End Region

#Region "Nodes for Toolbar Toggles"
	''' <summary>
	''' Each numbered toggle has its own constant rather than a name built at run time. This gives
	''' five color toggle slots, numbered from 1.
	''' </summary>
	Public Const dmIndentToggleNode As String = "IndentToggle"
	Public Const dmRightIndentToggleNode As String = "RightIndentToggle"
	Public Const dmRowHeightToggleNode As String = "RowHeightToggle"
	Public Const dmColWidthToggleNode As String = "ColWidthToggle"
	Public Const dmMyColorToggle1Node As String = "MyColorToggle1"
	Public Const dmMyColorToggle2Node As String = "MyColorToggle2"
	Public Const dmMyColorToggle3Node As String = "MyColorToggle3"
	Public Const dmMyColorToggle4Node As String = "MyColorToggle4"
	Public Const dmMyColorToggle5Node As String = "MyColorToggle5"
#End Region

#Region "Nodes for Style Toggle Buttons"
	'Style toggle buttons
	Public Const dmGeneralStyleToggleNode As String = "GeneralStyleToggle"
	''' <summary>
	''' General, Currency, Percent, Multiple, Date and Binary form the number-format toggles. The
	''' block after the blank line covers font, alignment, border and fill toggles.
	''' </summary>
	Public Const dmCurrencyStyleToggleNode As String = "CurrencyStyleToggle"
	Public Const dmPercentStyleToggleNode As String = "PercentStyleToggle"
	''' <summary>
	''' The capital T is part of the stored name; keep the value exactly as written even if the
	''' constant is renamed.
	''' </summary>
	Public Const dmMultipleStyleToggleNode As String = "MultipleSTyleToggle"
	Public Const dmDateStyleToggleNode As String = "DateStyleToggle"
	Public Const dmBinaryStyleToggleNode As String = "BinaryStyleToggle"

	''' <summary>
	''' "UnderlineStyleToggle" is distinct from the undo node "Underline" above, so the two can
	''' coexist in stored settings.
	''' </summary>
	Public Const dmUnderlineStyleToggleNode As String = "UnderlineStyleToggle"
	Public Const dmCenterStyleToggleNode As String = "CenterStyleToggle"
	Public Const dmHAlignStyleToggleNode As String = "HAlignStyleToggle"
	Public Const dmVAlignStyleToggleNode As String = "VAlignStyleToggle"
	Public Const dmBorderStyleToggleNode As String = "BorderStyleToggle"
	Public Const dmCellColorStyleToggleNode As String = "CellColorStyleToggle"

	'Style toggle buttons
	Public Const dmMyStyleToggle1Node As String = "MyStyleToggle1"
	''' <summary>
	''' There are fifteen user style slots, numbered 1 to 15 with no gaps. Adding a sixteenth means
	''' adding a new constant that follows the same pattern.
	''' </summary>
	Public Const dmMyStyleToggle2Node As String = "MyStyleToggle2"
	Public Const dmMyStyleToggle3Node As String = "MyStyleToggle3"
	Public Const dmMyStyleToggle4Node As String = "MyStyleToggle4"
	Public Const dmMyStyleToggle5Node As String = "MyStyleToggle5"
	Public Const dmMyStyleToggle6Node As String = "MyStyleToggle6"
	Public Const dmMyStyleToggle7Node As String = "MyStyleToggle7"
	Public Const dmMyStyleToggle8Node As String = "MyStyleToggle8"
	Public Const dmMyStyleToggle9Node As String = "MyStyleToggle9"
	Public Const dmMyStyleToggle10Node As String = "MyStyleToggle10"
	Public Const dmMyStyleToggle11Node As String = "MyStyleToggle11"
	Public Const dmMyStyleToggle12Node As String = "MyStyleToggle12"
	Public Const dmMyStyleToggle13Node As String = "MyStyleToggle13"
	Public Const dmMyStyleToggle14Node As String = "MyStyleToggle14"
	Public Const dmMyStyleToggle15Node As String = "MyStyleToggle15"

	''' <summary>
	''' There are five table style slots, numbered 1 to 5. They are kept apart from the fifteen
	''' plain style slots by the "Table" in each value.
	''' </summary>
	Public Const dmMyTableStyleToggle1Node As String = "MyTableStyleToggle1"
	Public Const dmMyTableStyleToggle2Node As String = "MyTableStyleToggle2"
	Public Const dmMyTableStyleToggle3Node As String = "MyTableStyleToggle3"
	Public Const dmMyTableStyleToggle4Node As String = "MyTableStyleToggle4"
	Public Const dmMyTableStyleToggle5Node As String = "MyTableStyleToggle5"
#End Region

#Region "Table Style Field Names"
	''' <summary>
	''' One field per table region, the same five regions as the number format collections in
	''' StyleFormatInformation.
	''' </summary>
	Public Const dmTopRowStyle As String = "TopRowStyle"
	Public Const dmBottomRowStyle As String = "BottomRowStyle"
	Public Const dmLeftColStyle As String = "LeftColStyle"
	Public Const dmRightColStyle As String = "RightColStyle"
	Public Const dmInteriorStyle As String = "InteriorStyle"
#End Region

#Region "Smart Copy Nodes"
	''' <summary>
	''' "Intervals" and "IntervalValues" differ only by a suffix. Swapping them would read or write
	''' the wrong field without any error.
	''' </summary>
	Public Const dmSCIntervals As String = "Intervals"
	Public Const dmSCIntervalValues As String = "IntervalValues"
	Public Const dmSCRule As String = "Rule"
	Public Const dmSCSkip As String = "Skip"
	Public Const dmSCFormulas As String = "Formulas"
	Public Const dmSCValues As String = "Values"
	Public Const dmSCText As String = "Text"
	Public Const dmSCFormat As String = "Format"
	Public Const dmSCAdjust As String = "Adjust"
	''' <summary>
	''' Show, Style, Spacing and Across recur in several groups below; each is unique only inside
	''' its own parent node.
	''' </summary>
	Public Const dmSCShow As String = "Show"
	''' <summary>
	''' The value is the all-capitals "OP", unlike the mixed-case values around it. A lookup must
	''' use this exact spelling.
	''' </summary>
	Public Const dmSCOp As String = "OP"
	Public Const dmSCValue As String = "Value"
	Public Const dmSCStopAtSum As String = "StopAtSum"
#End Region

#Region "Smart Fill Date Nodes"
	''' <summary>
	''' The date group repeats "Style", "Across", "Spacing" and "Show" from the number group.
	''' Separate constants with equal values let each group be edited in isolation, but changing one
	''' value does not change its twin.
	''' </summary>
	Public Const dmSFDStartDate As String = "StartDate"
	Public Const dmSFDEndDate As String = "EndDate"
	Public Const dmSFDDateUnit As String = "DateUnit"
	Public Const dmSFDStyle As String = "Style"
	Public Const dmSFDAcross As String = "Across"
	Public Const dmSFDSpacing As String = "Spacing"
	Public Const dmSFDShow As String = "Show"
#End Region

#Region "Smart Fill Number Nodes"
	''' <summary>
	''' The number fields mirror the date fields, with StartValue and EndValue in place of StartDate
	''' and EndDate. Interval and Type take the place of DateUnit.
	''' </summary>
	Public Const dmSFNStartValue As String = "StartValue"
	Public Const dmSFNEndValue As String = "EndValue"
	Public Const dmSFNInterval As String = "Interval"
	Public Const dmSFNType As String = "Type"
	Public Const dmSFNStyle As String = "Style"
	Public Const dmSFNSpacing As String = "Spacing"
	Public Const dmSFNAcross As String = "Across"
	Public Const dmSFNShow As String = "Show"
#End Region

#Region "Smart Formula Row Spacing Node"
	''' <summary>
	''' The row and column spacing groups mirror each other field for field. Rows become Cols in
	''' both the formula and reference names, and "Show" is shared by value.
	''' </summary>
	Public Const dmSFRSFmlaRows As String = "FmlaRows"
	Public Const dmSFRSReferenceRows As String = "ReferenceRows"
	Public Const dmSFRSShow As String = "Show"
#End Region

#Region "Smart Formula Column Spacing Node"
	Public Const dmSFCSFmlaCols As String = "FmlaCols"
	Public Const dmSFCSReferenceCols As String = "ReferenceCols"
	Public Const dmSFCSShow As String = "Show"
#End Region

#Region "Paste Row Col Info Node"
	''' <summary>
	''' "Rows" and "Cols" sit alongside per-item fields for size, hidden state and grouping.
	''' </summary>
	Public Const dmPRCIRows As String = "Rows"
	Public Const dmPRCICols As String = "Cols"
	Public Const dmPRCISize As String = "Size"
	''' <summary>
	''' The constant names end in "State", but the stored values are just "Hidden" and "Grouped".
	''' </summary>
	Public Const dmPRCIHiddenState As String = "Hidden"
	Public Const dmPRCIGroupedState As String = "Grouped"
	Public Const dmPRCIShow As String = "Show"
#End Region

#Region "Main Settings Node"
	''' <summary>
	''' "Settings" and "Setting" differ by one letter, as a container and item pair. Using one in
	''' place of the other matches nothing without raising an error.
	''' </summary>
	Public Const dmSettings As String = "Settings"
	Public Const dmSetting As String = "Setting"
	''' <summary>
	''' This follows the same plural container and singular item pattern as Settings and Setting.
	''' </summary>
	Public Const dmLookFors As String = "LookFors"
	Public Const dmLookFor As String = "LookFor"
	''' <summary>
	''' Name and AccessLevel each have several constants with the same value; they are
	''' interchangeable at run time, so choose by the node being read.
	''' </summary>
	Public Const dmToggleName As String = "Name"
	Public Const dmToggleFlag As String = "AccessLevel"
#End Region

#Region "Style fields"
	''' <summary>
	''' "TableStyles" pairs with dmTableStyleTag, "TableStyle", below under the same plural and
	''' singular pattern.
	''' </summary>
	Public Const dmStylesTag As String = "Styles"
	Public Const dmTableStylesTag As String = "TableStyles"
	''' <summary>
	''' Same value as dmToggleFlag.
	''' </summary>
	Public Const dmAccessLevel As String = "AccessLevel"
#End Region

#Region "TableStyle fields"
	Public Const dmTableStyleTag As String = "TableStyle"
	''' <summary>
	''' Same value as dmToggleName and RowColumnStructure.Name.
	''' </summary>
	Public Const dmTableStyleName As String = "Name"
#End Region

#Region "Row or Column Style Fields Names"
    ''' <summary>
    ''' Nested class holding only constants, referenced as RowColumnStructure.Name and so on;
    ''' NotInheritable plus a private constructor stop it being subclassed or created.
    ''' </summary>
    Public NotInheritable Class RowColumnStructure
        ''' <summary>
        ''' The class is nested in a module, so its constants can be referenced as
        ''' RowColumnStructure.Name without naming the module. Name is one of the shared "Name"
        ''' values noted above.
        ''' </summary>
        Public Const Name As String = "Name"
        ''' <summary>
        ''' There are exactly two style fields, FirstStyle and SecondStyle, for each row or column
        ''' entry.
        ''' </summary>
        Public Const FirstStyle As String = "FirstStyle"
        Public Const SecondStyle As String = "SecondStyle"
        ''' <summary>
        ''' NodeTag and StyleTag follow the container and item pattern, "RowColumnStyles" holding
        ''' "RowColumnStyle" entries.
        ''' </summary>
        Public Const NodeTag As String = "RowColumnStyles"
        Public Const StyleTag As String = "RowColumnStyle"
        ''' <summary>
        ''' These are node names without spaces; the two Name constants below are display text with
        ''' spaces.
        ''' </summary>
        Public Const RowStyleToggleNode1 As String = "RowStyleToggle1"
        ''' <summary>
        ''' The row and column constants differ only in the word Row or Column, in both the node
        ''' names and the display names.
        ''' </summary>
        Public Const ColumnStyleToggleNode1 As String = "ColumnStyleToggle1"
        Public Const RowStyleToggleName As String = "Every Other Row SmartCycle"
        Public Const ColumnStyleToggleName As String = "Every Other Column SmartCycle"

        ''' <summary>
        ''' The empty body does nothing. It exists only so that no other constructor is generated.
        ''' </summary>
        Private Sub New()
        End Sub
    End Class
#End Region

End Module
