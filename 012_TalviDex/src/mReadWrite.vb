' Saves a cUserSettings object to an XML preferences file and rebuilds one from it. The shared
' helper oDMVBLib.iXML(0) does both jobs: it writes the document and also acts as a cursor-based
' reader. SaveUserSettings has BuildUserSettingsXML write the whole UserSettings tree into that
' helper and then dumps it to disk, while LoadUserSettings loads a file into the same helper and
' LoadUserSettingsFromXML walks it back into a new object. Styles are read first because table
' styles, row/column styles, style toggles and several single settings name styles that are
' resolved through that collection. The reader moves the helper's current node into tool and
' toggle elements and back up again, so each step into an element is matched by a step up before
' the next lookup. Many elements fall back to defaults when absent, but others have no fallback,
' and a missing one makes the whole load return Nothing.
Imports DMFastTrack.mConst
Imports DMFastTrack.mSharedRoutines
Imports BrataRex
Imports EvtaTra
Imports EvtaTra.Utilities
Imports EvtaTra.Utilities.ExtensionMethods
Imports DMXLLibB.BelreVoClientSettings
Imports BelreVo.Utilities.Settings

Module mReadWrite
    ''' <summary>
    ''' Element names under UserSettings for the auto-colour flags and the colours. Each is read in
    ''' LoadUserSettingsFromXML and written under the same name in BuildUserSettingsXML. XML names
    ''' are case-sensitive, so a change to one of these strings changes both sides together, and
    ''' files written under the old name are no longer found.
    ''' </summary>
    Private Const dmAutoColorHyperlinksNode As String = "bAutoColorHyperlinks"
    Private Const dmAutoColorTextNode As String = "bAutoColorText"
    Private Const dmAutoColorDateNode As String = "bAutoColorDate"
    Private Const dmAutoColorBelreVoFormulaNode As String = "bAutoColorBelreVoFormula"
    ''' <summary>
    ''' Colour values are stored as integer text and read back with CInt. InputColor and
    ''' FormulaColor have no fallback in the loader, while each later colour has a default for a
    ''' missing element.
    ''' </summary>
    Private Const dmInputColorNode As String = "InputColor"
    Private Const dmFormulaColorNode As String = "FormulaColor"
    Private Const dmWksLinkColorNode As String = "WksLinkColor"
    Private Const dmWkbLinkColorNode As String = "WkbLinkColor"
    Private Const dmHyperLinkColorNode As String = "HyperLinkColor"
    Private Const dmContextLinkColorNode As String = "ContextLinkColor"
    Private Const dmPartialInputColorNode As String = "PartialInputColor"
    Private Const dmDummyNumberColorNode As String = "DummyNumberColor"
    Private Const dmAuditableBelreVoFormulaColorNode As String = "AuditableBelreVoFormulaColor"
    Private Const dmOtherBelreVoFormulaColorNode As String = "OtherBelreVoFormulaColor"
    ''' <summary>
    ''' The Style tag is used three ways: as the JSON style elements under Styles, as the member
    ''' entries of style toggles, and as the attribute that names the style of the two smart-fill
    ''' tools.
    ''' </summary>
    Private Const dmStyleTag As String = "Style"
    Private Const dmFriendlyName As String = "FriendlyName"
    Private Const dmNumberFormat As String = "NumberFormat"
    ''' <summary>
    ''' FontName, Underline, FontColor, Orientation, Indents, ShrinkToFit, WrapText, NumberFormat
    ''' and CellColor also serve as element names of the matching undo flags under UserSettings, and
    ''' Size names an attribute of PasteRowColInfo. Editing one of these strings therefore moves
    ''' those settings in the file as well.
    ''' </summary>
    Private Const dmFontName As String = "FontName"
    Private Const dmSize As String = "Size"
    Private Const dmBold As String = "Bold"
    Private Const dmItalics As String = "Italics"
    Private Const dmUnderLine As String = "Underline"
    Private Const dmFontColor As String = "FontColor"
    Private Const dmAsFontColor As String = "AsFontColor"
    Private Const dmCellColor As String = "CellColor"
    Private Const dmAsCellColorIndex As String = "AsCellColorIndex"
    Private Const dmHorizontalAlignment As String = "HorizontalAlignment"
    Private Const dmVerticalAlignment As String = "VerticalAlignment"
    Private Const dmOrientation As String = "Orientation"
    Private Const dmIndents As String = "Indents"
    Private Const dmShrinkToFit As String = "ShrinkToFit"
    Private Const dmWrapText As String = "WrapText"
    Private Const dmFontStrikeThrough As String = "FontStrikeThrough"
    Private Const dmComments As String = "Comments"
    Private Const dmBorderStyle As String = "BorderStyle"
    Private Const dmBorderWeight As String = "BorderWeight"
    Private Const dmBorderColor As String = "BorderColor"
    Private Const dmAsBorderColorIndex As String = "AsBorderColorIndex"
    Private Const dmbBorderTop As String = "BorderTop"
    Private Const dmbBorderBottom As String = "BorderBottom"
    Private Const dmbBorderLeft As String = "BorderLeft"
    Private Const dmbBorderRight As String = "BorderRight"
    Private Const dmbBordersInternal As String = "BordersInternal"
    Private Const dmCategory As String = "Category"
    Private Const dmbTransNumberFormat As String = "bTransNumberFormat"
    Private Const dmbTransFontSetting As String = "bTransFontSetting"
    Private Const dmbTransFontStyle As String = "bTransFontStyle"
    Private Const dmbTransFontSize As String = "bTransFontSize"
    Private Const dmbTransUnderline As String = "bTransUnderline"
    Private Const dmbTransFontColor As String = "bTransFontColor"
    Private Const dmbTransCellColor As String = "bTransCellColor"
    Private Const dmbTransHorizontalAlignment As String = "bTransHorizontalAlignment"
    Private Const dmbTransVerticalAlignment As String = "bTransVerticalAlignment"
    Private Const dmbTransOrientation As String = "bTransOrientation"
    Private Const dmbTransIndents As String = "bTransIndents"
    Private Const dmbTransShrinkToFit As String = "bTransShrinkToFit"
    Private Const dmbTransWrapText As String = "bTransWrapTest"
    Private Const dmbTransStrikeThrough As String = "bTransStrikeThrough"
    Private Const dmbTransBorders As String = "bTransBorders"
    ''' <summary>
    ''' TableStyles names both the top-level collection of table styles and the element nested
    ''' inside each table-style toggle that lists its members. Styles names the collection of
    ''' JSON-encoded styles.
    ''' </summary>
    Private Const dmTableStylesNode As String = "TableStyles"
    Private Const dmStylesNode As String = "Styles"

    'Default Modeling Tools Settings
    Friend Const DefaultQuickMultiplyValue As Integer = 10
    ''' <summary>
    ''' The quick multiply and divide defaults are Friend, unlike the rest. LoadUserSettingsFromXML
    ''' falls back to them when QuickMultiplyDefaultValue or QuickDivideDefaultValue is missing from
    ''' the file.
    ''' </summary>
    Friend Const DefaultQuickDivideValue As Integer = 10
    ''' <summary>
    ''' Defaults for the five modeling tools values, applied one by one by
    ''' ImportModelingToolsUserSettingsXml to each of its elements that is absent.
    ''' </summary>
    Private Const DefaultHistoricalValue As Integer = 3
    Private Const DefaultProjectedValue As Integer = 5
    Private Const DefaultSumBarValue As Boolean = True
    Private Const DefaultGroupRowsValue As Boolean = True
    Private Const DefaultAutoExpandsColsValue As Boolean = True

    ''' <summary>
    ''' Writes the five modeling tools values as plain elements at the helper's current position.
    ''' Inside BuildUserSettingsXML that position is the open UserSettings element, so these values
    ''' sit beside the other single values rather than in an element of their own. Booleans go out
    ''' through CStr as "True" or "False", and integers as decimal text. Its return value is never
    ''' assigned; the function is called for its writes.
    ''' </summary>
    Private Function BuildModelingToolsUserSettingsXml(modelingToolsUserSettings As GaldaTro.AtlasSettings.ModelingToolsUserSettingsModel)
        oDMVBLib.iXML(0).Elem("HistoricalPeriods", CStr(modelingToolsUserSettings.Historical))
        oDMVBLib.iXML(0).Elem("ProjectedPeriods", CStr(modelingToolsUserSettings.Projected))
        oDMVBLib.iXML(0).Elem("UseSumBar", CStr(modelingToolsUserSettings.SumBar))
        oDMVBLib.iXML(0).Elem("GroupSumRows", CStr(modelingToolsUserSettings.GroupRows))
        oDMVBLib.iXML(0).Elem("AutoExpandCols", CStr(modelingToolsUserSettings.AutoExpandCols))

    End Function

    ''' <summary>
    ''' Reads back the five elements written by BuildModelingToolsUserSettingsXml, taking the
    ''' matching Default constant for each one that is missing. For example, a file with
    ''' HistoricalPeriods "4" and no ProjectedPeriods gives 4 historical and 5 projected periods.
    ''' The values must be present at the same level as the cursor's other single values, so this
    ''' runs while the cursor is on UserSettings.
    ''' </summary>
    Private Function ImportModelingToolsUserSettingsXml(modelingToolsUserSettings As GaldaTro.AtlasSettings.ModelingToolsUserSettingsModel)
        Dim vNode As Xml.Linq.XElement

        vNode = oDMVBLib.iXML(0).GNode("HistoricalPeriods")
        ' CType turns the stored text into an Integer, so a present element whose text is not a
        ' whole number throws and ends the whole load.
        Dim historical As Integer = If(vNode Is Nothing, DefaultHistoricalValue, CType(vNode.NodeTypedValue(), Integer))

        vNode = oDMVBLib.iXML(0).GNode("ProjectedPeriods")
        Dim projected As Int32 = If(vNode Is Nothing, DefaultProjectedValue, CType(vNode.NodeTypedValue(), Integer))

        vNode = oDMVBLib.iXML(0).GNode("UseSumBar")
        ' The flags go through ConvertToBool, which reads the "True"/"False" text that CStr wrote
        ' on save.
        Dim useSumBar As Boolean = If(vNode Is Nothing, DefaultSumBarValue, oDMVBLib.iString(0).ConvertToBool(vNode.NodeTypedValue()))

        vNode = oDMVBLib.iXML(0).GNode("GroupSumRows")
        Dim groupSumRows As Boolean = If(vNode Is Nothing, DefaultGroupRowsValue, oDMVBLib.iString(0).ConvertToBool(vNode.NodeTypedValue()))

        vNode = oDMVBLib.iXML(0).GNode("AutoExpandCols")
        Dim autoExpandCols As Boolean = If(vNode Is Nothing, DefaultAutoExpandsColsValue, oDMVBLib.iString(0).ConvertToBool(vNode.NodeTypedValue()))

        ' A fresh model is built from the five values and then copied into the parameter with
        ' CopyFrom. A ByVal parameter can't replace the caller's reference, so the caller's
        ' ModelingToolsUserSettings object is updated through CopyFrom instead.
        Dim newMTSettings = New GaldaTro.AtlasSettings.ModelingToolsUserSettingsModel(historical, projected, useSumBar, groupSumRows, autoExpandCols)
        modelingToolsUserSettings.CopyFrom(newMTSettings)

    End Function

    ''' <summary>
    ''' Writes vUserSettings to vFileFullName and returns True. With no name given, it writes to
    ''' UserPreferences.xml in the settings folder. Any exception while building or dumping is
    ''' logged and becomes a False result instead of reaching the caller.
    ''' </summary>
    Public Function SaveUserSettings(ByVal vUserSettings As cUserSettings, Optional ByVal vFileFullName As String = "") As Boolean

        Try

            ' The folder and file name are joined by plain concatenation, so SettingsPath has to
            ' end with a path separator for the file to land inside that folder.
            If vFileFullName = "" Then vFileFullName = oDMVBLib.iFileLocations.SettingsPath & "UserPreferences.xml"
            ' The build, dump and clear all run inside this iDMState scope, which the Using block
            ' disposes when it ends, including when an exception leaves it.
            Using New DMVBLibB.iDMState

                BuildUserSettingsXML(vUserSettings)

                ' BuildUserSettingsXML leaves the finished document in the shared helper. Dump
                ' writes it to the file, and ClearAll then empties the helper so the next use of
                ' iXML(0) does not start from this tree.
                oDMVBLib.iXML(0).Dump(vFileFullName)
                oDMVBLib.iXML(0).ClearAll()
            End Using

            Return True

        Catch ex As Exception

            Logger.LogError(ex)

            Return False

        End Try

    End Function

    ''' <summary>
    ''' The settings a preferences file holds (as SaveUserSettings writes one); Nothing when it can't
    ''' be read as one.
    ''' </summary>
    Public Function LoadUserSettings(ByVal vFileFullName As String) As cUserSettings
        ' GetTopXMLNode loads the file into iXML(0) and yields its top node; Nothing means the
        ' file could not be read, and the method stops before parsing. LoadUserSettingsFromXML
        ' reads from whatever document the helper now holds, so the two calls have to stay in this
        ' order with nothing using iXML(0) between them.
        If oDMVBLib.iXML(0).GetTopXMLNode(vFileFullName) Is Nothing Then Return Nothing
        Return LoadUserSettingsFromXML()
    End Function

    ''' <summary>
    ''' Rebuilds a cUserSettings from the document already loaded in iXML(0), in the layout
    ''' BuildUserSettingsXML writes. Single values are found by element name with GNode, and each
    ''' tool's values are read as attributes after WNode steps into its element. Where the code
    ''' checks for Nothing, a missing element falls back to a default. Every other lookup is used
    ''' directly, so a missing required element or an unreadable number throws. That error is logged
    ''' as a warning and the caller gets Nothing rather than a half-filled object.
    ''' </summary>
    Public Function LoadUserSettingsFromXML() As [cUserSettings]
        Try
            Dim vUserSettings As New cUserSettings
            ' WNode moves the helper's cursor to the UserSettings element. The element is kept so
            ' the cursor can be put back on it once the style collections have been read.
            Dim vRootNode = oDMVBLib.iXML(0).WNode("UserSettings")

            'Reading the styles and tablestyles
            vUserSettings.Styles = LoadStylesFromXML()
            ' Table styles and row/column styles name their part styles, which
            ' StyleFromXMLAttribute resolves through vUserSettings.Styles. Styles therefore has to
            ' be assigned before either of these two calls.
            vUserSettings.TableStyles = LoadTableStylesFromXML(vUserSettings)
            vUserSettings.RowColumnStyles = LoadRowColumnStylesFromXML(vUserSettings)

            ' The style loaders call GAttr with their own elements, the same call the toggle
            ' loaders rely on to make an element the cursor. Putting the cursor back on
            ' UserSettings makes the GNode lookups below start from the right place.
            oDMVBLib.iXML(0).oNode = vRootNode

            ' The paintbrush and sheet styles are stored as style names and resolved against the
            ' collection just loaded. Both elements are required, because a missing one leaves
            ' GNode returning Nothing, which is dereferenced here.
            vUserSettings.DMPaintbrushStyle = vUserSettings.Styles.Item(oDMVBLib.iXML(0).GNode("DMPaintbrushStyle").NodeTypedValue())
            vUserSettings.SheetStyle = vUserSettings.Styles.Item(oDMVBLib.iXML(0).GNode("SheetStyle").NodeTypedValue())
            ' ErrorMsg goes through TranslateIntoSymbol, the same treatment the Name attributes of
            ' styles and toggles get. The element is required.
            vUserSettings.ErrorMsg = oDMVBLib.iString.TranslateIntoSymbol(CType(oDMVBLib.iXML(0).GNode("ErrorMsg").NodeTypedValue(), String))

            'Check if the nodes exists or nor as we may have a null value
            Dim vTempNode = oDMVBLib.iXML(0).GNode("QuickMultiplyDefaultValue")

            ' A missing element gives the default of 10. A present one is converted with CType, so
            ' text that is not a whole number throws and ends the load.
            vUserSettings.QuickMultiplyDefaultValue = If(vTempNode Is Nothing, DefaultQuickMultiplyValue, CType(vTempNode.NodeTypedValue, Integer))

            vTempNode = oDMVBLib.iXML(0).GNode("QuickDivideDefaultValue")

            vUserSettings.QuickDivideDefaultValue = If(vTempNode Is Nothing, DefaultQuickDivideValue, CType(vTempNode.NodeTypedValue, Integer))

            ' ZoomInterval has no fallback: a file without it fails the load and returns Nothing.
            vUserSettings.ZoomInterval = CInt(oDMVBLib.iXML(0).GNode("ZoomInterval").NodeTypedValue)
            ' The modeling tools elements are siblings of the values around them, so the cursor
            ' must still be on UserSettings here.
            ImportModelingToolsUserSettingsXml(vUserSettings.ModelingToolsUserSettings)

            ' When ClearConditionalFormats or SameNumFormatOnIncDecDecimal is absent, that setting
            ' defaults to True.
            vTempNode = oDMVBLib.iXML(0).GNode("ClearConditionalFormats")
            If vTempNode IsNot Nothing Then
                vUserSettings.bClearConditionalFormats = oDMVBLib.iString.ConvertToBool(vTempNode.NodeTypedValue)
            Else
                vUserSettings.bClearConditionalFormats = True
            End If

            vTempNode = oDMVBLib.iXML(0).GNode("SameNumFormatOnIncDecDecimal")
            If vTempNode IsNot Nothing Then
                vUserSettings.bSameNumFormatOnIncDecDecimal = oDMVBLib.iString.ConvertToBool(vTempNode.NodeTypedValue)
            Else
                vUserSettings.bSameNumFormatOnIncDecDecimal = True
            End If
            ' UseIfError, bAutoColorOn and the hyperlink, text and date auto-colour flags have no
            ' fallback. Any one of them missing fails the load.
            vUserSettings.bUseIfError = oDMVBLib.iString.ConvertToBool(oDMVBLib.iXML(0).GNode("UseIfError").NodeTypedValue)
            vUserSettings.bAutoColorOn = oDMVBLib.iString.ConvertToBool(oDMVBLib.iXML(0).GNode("bAutoColorOn").NodeTypedValue)
            vUserSettings.bAutoColorHyperlinks = oDMVBLib.iString.ConvertToBool(oDMVBLib.iXML(0).GNode(dmAutoColorHyperlinksNode).NodeTypedValue)
            vUserSettings.bAutoColorText = oDMVBLib.iString.ConvertToBool(oDMVBLib.iXML(0).GNode(dmAutoColorTextNode).NodeTypedValue)
            vUserSettings.bAutoColorDate = oDMVBLib.iString.ConvertToBool(oDMVBLib.iXML(0).GNode(dmAutoColorDateNode).NodeTypedValue)
            vTempNode = oDMVBLib.iXML(0).GNode(dmAutoColorBelreVoFormulaNode)
            If vTempNode IsNot Nothing Then
                vUserSettings.bAutoColorBelreVoFormula = oDMVBLib.iString.ConvertToBool(vTempNode.NodeTypedValue)
            Else
                'If the user never logged in since we started tracking whether the user had auto color on BelreVo formulas, set this
                'new property to the default value from the Excel add-in constant.
                vUserSettings.bAutoColorBelreVoFormula = (GaldaTro.mConst.dmDefaultAuditableBelreVoFormulaColor() <> 0)
            End If

            ' The input and formula colours are required integers. The colours after them each
            ' fall back when their element is absent.
            vUserSettings.InputColor = CInt(oDMVBLib.iXML(0).GNode(dmInputColorNode).NodeTypedValue)
            vUserSettings.FormulaColor = CInt(oDMVBLib.iXML(0).GNode(dmFormulaColorNode).NodeTypedValue)
            ' vTemp carries each colour as text, whether it came from the file or from a default
            ' constant, so every colour ends up converted by the same CInt call.
            Dim vTemp As String
            Dim vTempBool As Boolean
            'WKSLINKED
            vTempNode = oDMVBLib.iXML(0).GNode(dmWksLinkColorNode)
            ' A file without WksLinkColor is read from the element LinkColor instead. In that case
            ' LinkColor must exist, or the load fails.
            If vTempNode IsNot Nothing Then
                vTemp = vTempNode.NodeTypedValue
            Else
                vTemp = oDMVBLib.iXML(0).GNode("LinkColor").NodeTypedValue
            End If
            vUserSettings.WksLinkColor = CInt(vTemp)
            'WKBLINKED
            vTempNode = oDMVBLib.iXML(0).GNode(dmWkbLinkColorNode)
            If vTempNode IsNot Nothing Then
                vTemp = vTempNode.NodeTypedValue
            Else
                ' Missing workbook-link, hyperlink, context-link, partial-input, dummy-number and
                ' formula colours take their GaldaTro.mConst defaults. Each default is stored in
                ' the String vTemp and turned back into an Integer by CInt, like a value from the
                ' file.
                vTemp = GaldaTro.mConst.dmDefaultWkbLinkColor
            End If
            vUserSettings.WkbLinkColor = CInt(vTemp)
            'DM Links

            vTempNode = oDMVBLib.iXML(0).GNode(dmHyperLinkColorNode)
            If vTempNode IsNot Nothing Then
                vTemp = vTempNode.NodeTypedValue
            Else
                vTemp = GaldaTro.mConst.dmDefaultHyperLinkColor
            End If
            vUserSettings.HyperLinkColor = CInt(vTemp)
            ' context Link()
            vTempNode = oDMVBLib.iXML(0).GNode(dmContextLinkColorNode)
            If vTempNode IsNot Nothing Then
                vTemp = vTempNode.NodeTypedValue
            Else
                vTemp = GaldaTro.mConst.dmDefaultContextLinkColor
            End If
            vUserSettings.ContextLinkColor = CInt(vTemp)
            ' PartialInputColor
            vTempNode = oDMVBLib.iXML(0).GNode(dmPartialInputColorNode)
            If vTempNode IsNot Nothing Then
                vTemp = vTempNode.NodeTypedValue
            Else
                vTemp = GaldaTro.mConst.dmDefaultPartialInputColor
            End If
            vUserSettings.PartialInputColor = CInt(vTemp)
            ' DummyNumberColor
            vTempNode = oDMVBLib.iXML(0).GNode(dmDummyNumberColorNode)
            If vTempNode IsNot Nothing Then
                vTemp = vTempNode.NodeTypedValue
            Else
                vTemp = GaldaTro.mConst.dmDefaultDummyNumberColor
            End If
            vUserSettings.DummyNumberColor = CInt(vTemp)

            'AUDITABLE BELREVO FORMULA
            vTempNode = oDMVBLib.iXML(0).GNode(dmAuditableBelreVoFormulaColorNode)
            If vTempNode IsNot Nothing Then
                vTemp = vTempNode.NodeTypedValue
            Else
                vTemp = GaldaTro.mConst.dmDefaultAuditableBelreVoFormulaColor
            End If
            vUserSettings.AuditableBelreVoFormulaColor = CInt(vTemp)

            'OTHER BELREVO FORMULA
            vTempNode = oDMVBLib.iXML(0).GNode(dmOtherBelreVoFormulaColorNode)
            If vTempNode IsNot Nothing Then
                vTemp = vTempNode.NodeTypedValue
            Else
                vTemp = GaldaTro.mConst.dmDefaultOtherBelreVoFormulaColor
            End If
            vUserSettings.OtherBelreVoFormulaColor = CInt(vTemp)
            'UndoCellMax
            vTempNode = oDMVBLib.iXML(0).GNode("UndoCellMax")
            ' UndoCellMax is the only undo setting that is a number; a missing element gives the
            ' GaldaTro default.
            Dim vTempInt As Integer
            If vTempNode IsNot Nothing Then
                vTempInt = CInt(vTempNode.NodeTypedValue)
            Else
                vTempInt = GaldaTro.mConst.dmDefaultUndoCellMax
            End If
            vUserSettings.UndoCellMax = vTempInt
            'UndoFontName

            vTempNode = oDMVBLib.iXML(0).GNode(dmFontName)
            If vTempNode IsNot Nothing Then
                ' The undo flags are read with CBool, which accepts the "True"/"False" text CStr
                ' writes for a Boolean. Each missing flag takes its own GaldaTro default, so a
                ' file missing only some of them keeps the rest as stored.
                vTempBool = CBool(vTempNode.NodeTypedValue)
            Else
                vTempBool = GaldaTro.mConst.dmDefaultUndoFontName
            End If
            vUserSettings.bUndoFontName = vTempBool

            'UndoFontSize
            vTempNode = oDMVBLib.iXML(0).GNode("FontSize")
            If vTempNode IsNot Nothing Then
                vTempBool = CBool(vTempNode.NodeTypedValue)
            Else
                vTempBool = GaldaTro.mConst.dmDefaultUndoFontSize
            End If
            vUserSettings.bUndoFontSize = vTempBool
            'Undofontcolor
            vTempNode = oDMVBLib.iXML(0).GNode(dmFontColor)
            If vTempNode IsNot Nothing Then
                vTempBool = CBool(vTempNode.NodeTypedValue)
            Else
                vTempBool = GaldaTro.mConst.dmDefaultUndoFontColor
            End If
            vUserSettings.bUndoFontColor = vTempBool
            'UndoFontStyle
            vTempNode = oDMVBLib.iXML(0).GNode("FontStyle")
            If vTempNode IsNot Nothing Then
                vTempBool = CBool(vTempNode.NodeTypedValue)
            Else
                vTempBool = GaldaTro.mConst.dmDefaultUndoFontStyle
            End If
            vUserSettings.bUndoFontStyle = vTempBool
            'UndoUnderline
            vTempNode = oDMVBLib.iXML(0).GNode(dmUnderLine)
            If vTempNode IsNot Nothing Then
                vTempBool = CBool(vTempNode.NodeTypedValue)
            Else
                vTempBool = GaldaTro.mConst.dmDefaultUndoUnderline
            End If
            vUserSettings.bUndoUnderline = vTempBool
            'UndoStrikeThrough
            vTempNode = oDMVBLib.iXML(0).GNode("Strikethrough")
            If vTempNode IsNot Nothing Then
                vTempBool = CBool(vTempNode.NodeTypedValue)
            Else
                vTempBool = GaldaTro.mConst.dmDefaultUndoStrikethrough
            End If
            vUserSettings.bUndoStrikethrough = vTempBool
            'UndoScripts
            vTempNode = oDMVBLib.iXML(0).GNode("Scripts")
            If vTempNode IsNot Nothing Then
                vTempBool = CBool(vTempNode.NodeTypedValue)
            Else
                vTempBool = GaldaTro.mConst.dmDefaultUndoScripts
            End If
            vUserSettings.bUndoScripts = vTempBool
            'UndoHorizAlign
            vTempNode = oDMVBLib.iXML(0).GNode("HorizAlign")
            If vTempNode IsNot Nothing Then
                vTempBool = CBool(vTempNode.NodeTypedValue)
            Else
                vTempBool = GaldaTro.mConst.dmDefaultUndoHorizAlign
            End If
            vUserSettings.bUndoHorizAlign = vTempBool
            'UndoVertAlign
            vTempNode = oDMVBLib.iXML(0).GNode("VertAlign")
            If vTempNode IsNot Nothing Then
                vTempBool = CBool(vTempNode.NodeTypedValue)
            Else
                vTempBool = GaldaTro.mConst.dmDefaultUndoVertAlign
            End If
            vUserSettings.bUndoVertAlign = vTempBool
            'UndoOrientation
            vTempNode = oDMVBLib.iXML(0).GNode(dmOrientation)
            If vTempNode IsNot Nothing Then
                vTempBool = CBool(vTempNode.NodeTypedValue)
            Else
                vTempBool = GaldaTro.mConst.dmDefaultUndoOrientation
            End If
            vUserSettings.bUndoOrientation = vTempBool
            'UndoIndents
            vTempNode = oDMVBLib.iXML(0).GNode(dmIndents)
            If vTempNode IsNot Nothing Then
                vTempBool = CBool(vTempNode.NodeTypedValue)
            Else
                vTempBool = GaldaTro.mConst.dmDefaultUndoIndents
            End If
            vUserSettings.bUndoIndents = vTempBool
            'UndoShrinkToFit
            vTempNode = oDMVBLib.iXML(0).GNode(dmShrinkToFit)
            If vTempNode IsNot Nothing Then
                vTempBool = CBool(vTempNode.NodeTypedValue)
            Else
                vTempBool = GaldaTro.mConst.dmDefaultUndoShrinkToFit
            End If
            vUserSettings.bUndoShrinkToFit = vTempBool
            'UndoWrapText
            vTempNode = oDMVBLib.iXML(0).GNode(dmWrapText)
            If vTempNode IsNot Nothing Then
                vTempBool = CBool(vTempNode.NodeTypedValue)
            Else
                vTempBool = GaldaTro.mConst.dmDefaultUndoWrapText
            End If
            vUserSettings.bUndoWrapText = vTempBool
            'UndoNumberFormat
            vTempNode = oDMVBLib.iXML(0).GNode(dmNumberFormat)
            If vTempNode IsNot Nothing Then
                vTempBool = CBool(vTempNode.NodeTypedValue)
            Else
                vTempBool = GaldaTro.mConst.dmDefaultUndoNumberFormat
            End If
            vUserSettings.bUndoNumberFormat = vTempBool
            'UndoBorders
            vTempNode = oDMVBLib.iXML(0).GNode("Borders")
            If vTempNode IsNot Nothing Then
                vTempBool = CBool(vTempNode.NodeTypedValue)
            Else
                vTempBool = GaldaTro.mConst.dmDefaultUndoBorders
            End If
            vUserSettings.bUndoBorders = vTempBool
            'UndoCellColor
            vTempNode = oDMVBLib.iXML(0).GNode(dmCellColor)
            If vTempNode IsNot Nothing Then
                vTempBool = CBool(vTempNode.NodeTypedValue)
            Else
                vTempBool = GaldaTro.mConst.dmDefaultUndoCellColor
            End If
            vUserSettings.bUndoCellColor = vTempBool
            'UndoFormula
            vTempNode = oDMVBLib.iXML(0).GNode("Formula")
            If vTempNode IsNot Nothing Then
                vTempBool = CBool(vTempNode.NodeTypedValue)
            Else
                vTempBool = GaldaTro.mConst.dmDefaultUndoFormula
            End If
            vUserSettings.bUndoFormula = vTempBool

            ' When their elements are missing, DisableF1 defaults to False and BloatedXLBWarning
            ' defaults to True.
            vTempNode = oDMVBLib.iXML(0).GNode("DisableF1")
            If vTempNode IsNot Nothing Then
                vTempBool = oDMVBLib.iString.ConvertToBool(vTempNode.NodeTypedValue)
            Else
                vTempBool = False
            End If
            vUserSettings.bDisableF1 = vTempBool

            vTempNode = oDMVBLib.iXML(0).GNode("BloatedXLBWarning")
            If vTempNode IsNot Nothing Then
                vTempBool = oDMVBLib.iString.ConvertToBool(vTempNode.NodeTypedValue)
            Else
                vTempBool = True
            End If
            vUserSettings.bBloatedXLBWarning = vTempBool
            'SMARTCOPYRIGHT
            oDMVBLib.iXML(0).WNode("SmartCopyRight")
            vUserSettings.SmartCopyRightIntervals = oDMVBLib.iXML(0).GAttr("Intervals")
            ' IntervalValues goes through CInt, so an empty or non-numeric attribute throws.
            ' Intervals, Rule, OP and Value are kept as the strings they are in the file.
            vUserSettings.SmartCopyRightIntervalValue = CInt(oDMVBLib.iXML(0).GAttr("IntervalValues"))
            vUserSettings.SmartCopyRightRule = oDMVBLib.iXML(0).GAttr("Rule")
            vUserSettings.bSmartCopyRightSkip = oDMVBLib.iString.ConvertToBool(oDMVBLib.iXML(0).GAttr("Skip"))
            vUserSettings.bSmartCopyRightFormulas = oDMVBLib.iString.ConvertToBool(oDMVBLib.iXML(0).GAttr("Formulas"))
            vUserSettings.bSmartCopyRightValues = oDMVBLib.iString.ConvertToBool(oDMVBLib.iXML(0).GAttr("Values"))
            vTemp = oDMVBLib.iXML(0).GAttr("Text")
            ' A missing or empty Text attribute counts as True: assigning the Boolean to the
            ' String vTemp stores "True", which ConvertToBool then reads back.
            If vTemp = "" Then vTemp = True
            vUserSettings.bSmartCopyRightText = oDMVBLib.iString.ConvertToBool(vTemp)
            vUserSettings.SmartCopyRightOp = oDMVBLib.iXML(0).GAttr("OP")
            vUserSettings.SmartCopyRightValue = oDMVBLib.iXML(0).GAttr("Value")
            vUserSettings.bSmartCopyRightFormat = oDMVBLib.iString.ConvertToBool(oDMVBLib.iXML(0).GAttr("Format"))
            vUserSettings.bSmartCopyRightAdjust = oDMVBLib.iString.ConvertToBool(oDMVBLib.iXML(0).GAttr("Adjust"))
            vUserSettings.bSmartCopyRightShow = oDMVBLib.iString.ConvertToBool(oDMVBLib.iXML(0).GAttr("Show"))
            oDMVBLib.iXML(0).WNode("", vUp:=True)
            'SMARTCOPYDOWN
            oDMVBLib.iXML(0).WNode("SmartCopyDown")
            vUserSettings.SmartCopyDownIntervals = oDMVBLib.iXML(0).GAttr("Intervals")
            vUserSettings.SmartCopyDownIntervalValue = CInt(oDMVBLib.iXML(0).GAttr("IntervalValues"))
            vUserSettings.SmartCopyDownRule = oDMVBLib.iXML(0).GAttr("Rule")
            vUserSettings.bSmartCopyDownSkip = oDMVBLib.iString.ConvertToBool(oDMVBLib.iXML(0).GAttr("Skip"))
            vUserSettings.bSmartCopyDownFormulas = oDMVBLib.iString.ConvertToBool(oDMVBLib.iXML(0).GAttr("Formulas"))
            vUserSettings.bSmartCopyDownValues = oDMVBLib.iString.ConvertToBool(oDMVBLib.iXML(0).GAttr("Values"))
            vTemp = oDMVBLib.iXML(0).GAttr("Text")
            If vTemp = "" Then vTemp = True
            vUserSettings.bSmartCopyDownText = oDMVBLib.iString.ConvertToBool(vTemp)
            vUserSettings.SmartCopyDownOp = oDMVBLib.iXML(0).GAttr("OP")
            vUserSettings.SmartCopyDownValue = oDMVBLib.iXML(0).GAttr("Value")
            vUserSettings.bSmartCopyDownFormat = oDMVBLib.iString.ConvertToBool(oDMVBLib.iXML(0).GAttr("Format"))
            vUserSettings.bSmartCopyDownAdjust = oDMVBLib.iString.ConvertToBool(oDMVBLib.iXML(0).GAttr("Adjust"))
            vUserSettings.bSmartCopyDownShow = oDMVBLib.iString.ConvertToBool(oDMVBLib.iXML(0).GAttr("Show"))
            ' StopAtSum follows the same rule, so an empty attribute gives True.
            vTemp = oDMVBLib.iXML(0).GAttr("StopAtSum")
            If vTemp = "" Then vTemp = True
            vUserSettings.bSmartCopyDownStopAtSum = oDMVBLib.iString.ConvertToBool(vTemp)
            oDMVBLib.iXML(0).WNode("", vUp:=True)
            'SMARTFILLDATES
            oDMVBLib.iXML(0).WNode("SmartFillDates")
            ' Both dates are needed to use them. If either attribute is empty,
            ' SmartFillDatesSettingAvailable is False and the date properties keep whatever a new
            ' cUserSettings holds. For example, a StartDate with an empty EndDate still marks the
            ' setting unavailable, and BuildUserSettingsXML then leaves both dates out on the next
            ' save.
            If oDMVBLib.iXML(0).GAttr("StartDate") = "" Or oDMVBLib.iXML(0).GAttr("EndDate") = "" Then
                vUserSettings.SmartFillDatesSettingAvailable = False
            Else
                ' The dates are parsed with the helper's local-date conversion. They were written
                ' with ToShortDateString, which uses the current culture's short date form.
                vUserSettings.SmartFillDatesStartDate = oDMVBLib.iIntl.LocalStringToDate(oDMVBLib.iXML(0).GAttr("StartDate"))
                vUserSettings.SmartFillDatesEndDate = oDMVBLib.iIntl.LocalStringToDate(oDMVBLib.iXML(0).GAttr("EndDate"))
                vUserSettings.SmartFillDatesSettingAvailable = True
            End If
            ' DateUnit is kept as stored text. The tool's style is stored by name in the Style
            ' attribute and resolved through the loaded Styles collection, and Spacing must be
            ' numeric for CInt.
            vUserSettings.SmartFillDatesDateUnit = oDMVBLib.iXML(0).GAttr("DateUnit")
            vUserSettings.SmartFillDatesStyle = vUserSettings.Styles.Item(oDMVBLib.iXML(0).GAttr(dmStyleTag))
            vUserSettings.bSmartFillDatesAcross = oDMVBLib.iString.ConvertToBool(oDMVBLib.iXML(0).GAttr("Across"))
            vUserSettings.SmartFillDatesSpacing = CInt(oDMVBLib.iXML(0).GAttr("Spacing"))
            vUserSettings.bSmartFillDatesShow = oDMVBLib.iString.ConvertToBool(oDMVBLib.iXML(0).GAttr("Show"))
            oDMVBLib.iXML(0).WNode("", vUp:=True)
            'SMARTFILLNUMBERS
            oDMVBLib.iXML(0).WNode("SmartFillNumbers")
            ' Start, end, interval and spacing must all be numeric for CInt, or the load fails.
            vUserSettings.SmartFillNumbersStartValue = CInt(oDMVBLib.iXML(0).GAttr("StartValue"))
            vUserSettings.SmartFillNumbersEndValue = CInt(oDMVBLib.iXML(0).GAttr("EndValue"))
            vUserSettings.SmartFillNumbersInterval = CInt(oDMVBLib.iXML(0).GAttr("Interval"))
            ' Type is written as the text of a Short, through CShort on save, and CShort turns it
            ' back here.
            vUserSettings.SmartFillNumbersType = CShort(oDMVBLib.iXML(0).GAttr("Type"))
            vUserSettings.SmartFillNumbersStyle = vUserSettings.Styles.Item(oDMVBLib.iXML(0).GAttr(dmStyleTag))

            vUserSettings.bSmartFillNumbersAcross = oDMVBLib.iString.ConvertToBool(oDMVBLib.iXML(0).GAttr("Across"))
            vUserSettings.SmartFillNumbersSpacing = CInt(oDMVBLib.iXML(0).GAttr("Spacing"))
            vUserSettings.bSmartFillNumbersShow = oDMVBLib.iString.ConvertToBool(oDMVBLib.iXML(0).GAttr("Show"))
            oDMVBLib.iXML(0).WNode("", vUp:=True)
            'SMARTFMLAROWSPACING
            oDMVBLib.iXML(0).WNode("SmartFmlaRowSpacing")
            ' Both spacing tools store two row or column counts and a Show flag, and each count
            ' must parse with CInt.
            vUserSettings.SmartFmlaRowSpacingFmlaRows = CInt(oDMVBLib.iXML(0).GAttr("FmlaRows"))
            vUserSettings.SmartFmlaRowSpacingReferenceRows = CInt(oDMVBLib.iXML(0).GAttr("ReferenceRows"))
            vUserSettings.bSmartFmlaRowSpacingShow = oDMVBLib.iString.ConvertToBool(oDMVBLib.iXML(0).GAttr("Show"))
            oDMVBLib.iXML(0).WNode("", vUp:=True)
            'SMARTFMLACOLSPACING
            oDMVBLib.iXML(0).WNode("SmartFmlaColSpacing")
            vUserSettings.SmartFmlaColSpacingFmlaCols = CInt(oDMVBLib.iXML(0).GAttr("FmlaCols"))
            vUserSettings.SmartFmlaColSpacingReferenceCols = CInt(oDMVBLib.iXML(0).GAttr("ReferenceCols"))
            vUserSettings.bSmartFmlaColSpacingShow = oDMVBLib.iString.ConvertToBool(oDMVBLib.iXML(0).GAttr("Show"))
            oDMVBLib.iXML(0).WNode("", vUp:=True)
            Dim vPasteRowColInfoNode As Xml.Linq.XElement
            ' PasteRowColInfo is looked up rather than stepped into, so a file without it gets its
            ' values from LoadDefaultPasteRowColumnInfoSettings instead of failing.
            vPasteRowColInfoNode = oDMVBLib.iXML(0).GNode("PasteRowColInfo")
            If vPasteRowColInfoNode Is Nothing Then
                ' This situation arises when going to R2023 for the first time

                LoadDefaultPasteRowColumnInfoSettings(vUserSettings)
            Else
                'PASTEROWCOLINFO
                vUserSettings.bPasteRowInfo = oDMVBLib.iString.ConvertToBool(oDMVBLib.iXML(0).GAttr("Rows", vPasteRowColInfoNode))
                ' Only the Rows read above passes the element. This and the following GAttr calls,
                ' and the closing WNode("", vUp:=True), rely on PasteRowColInfo having become the
                ' current node, the same pattern the toggle loaders below use.
                vUserSettings.bPasteColInfo = oDMVBLib.iString.ConvertToBool(oDMVBLib.iXML(0).GAttr("Cols"))
                vUserSettings.bPasteRowColSize = oDMVBLib.iString.ConvertToBool(oDMVBLib.iXML(0).GAttr(dmSize))
                vUserSettings.bPasteRowColHiddenState = oDMVBLib.iString.ConvertToBool(oDMVBLib.iXML(0).GAttr("Hidden"))
                vUserSettings.bPasteRowColGroupedState = oDMVBLib.iString.ConvertToBool(oDMVBLib.iXML(0).GAttr("Grouped"))
                vUserSettings.bPasteRowColInfoShow = oDMVBLib.iString.ConvertToBool(oDMVBLib.iXML(0).GAttr("Show"))
                oDMVBLib.iXML(0).WNode("", vUp:=True)
                vPasteRowColInfoNode = Nothing
            End If

            ' IndentToggle, RowHeightToggle, ColWidthToggle and the five colour toggles are
            ' required. A missing one reaches LoadLongToggleFromXML as Nothing, and the load fails
            ' there.
            vUserSettings.IndentToggle = LoadLongToggleFromXML(oDMVBLib.iXML(0).GNode("IndentToggle"))

            vTempNode = oDMVBLib.iXML(0).GNode("RightIndentToggle")
            If vTempNode IsNot Nothing Then
                vUserSettings.RightIndentToggle = LoadLongToggleFromXML(vTempNode)
            Else
                ' An absent RightIndentToggle gets a public toggle whose Setting and LookFor lists
                ' are both 1, 2, 3, 4, 0. These are the same lists LoadLongToggleFromXML would
                ' read from an element holding those children in that order.
                vUserSettings.RightIndentToggle = NewLongToggle("Right Indent SmartCycle", DMVBLibB.iEnum.ConstAccessLevel.Public)
                vUserSettings.RightIndentToggle.Settings.Add(1)
                vUserSettings.RightIndentToggle.Settings.Add(2)
                vUserSettings.RightIndentToggle.Settings.Add(3)
                vUserSettings.RightIndentToggle.Settings.Add(4)
                vUserSettings.RightIndentToggle.Settings.Add(0)
                vUserSettings.RightIndentToggle.LookFors.Add(1)
                vUserSettings.RightIndentToggle.LookFors.Add(2)
                vUserSettings.RightIndentToggle.LookFors.Add(3)
                vUserSettings.RightIndentToggle.LookFors.Add(4)
                vUserSettings.RightIndentToggle.LookFors.Add(0)

            End If

            vUserSettings.RowHeightToggle = LoadLongToggleFromXML(oDMVBLib.iXML(0).GNode("RowHeightToggle"))
            vUserSettings.ColWidthToggle = LoadLongToggleFromXML(oDMVBLib.iXML(0).GNode("ColWidthToggle"))

            vUserSettings.MyColorToggle1 = LoadLongToggleFromXML(oDMVBLib.iXML(0).GNode("MyColorToggle1"))
            vUserSettings.MyColorToggle2 = LoadLongToggleFromXML(oDMVBLib.iXML(0).GNode("MyColorToggle2"))
            vUserSettings.MyColorToggle3 = LoadLongToggleFromXML(oDMVBLib.iXML(0).GNode("MyColorToggle3"))
            vUserSettings.MyColorToggle4 = LoadLongToggleFromXML(oDMVBLib.iXML(0).GNode("MyColorToggle4"))
            vUserSettings.MyColorToggle5 = LoadLongToggleFromXML(oDMVBLib.iXML(0).GNode("MyColorToggle5"))

            ' Style toggles hold style names that are resolved against vUserSettings.Styles, which
            ' is loaded by this point. Each of these toggle elements is required.
            vUserSettings.GeneralStyleToggle = LoadStyleToggleFromXML(oDMVBLib.iXML(0).GNode("GeneralStyleToggle"), vUserSettings.Styles)
            vUserSettings.CurrencyStyleToggle = LoadStyleToggleFromXML(oDMVBLib.iXML(0).GNode("CurrencyStyleToggle"), vUserSettings.Styles)
            vUserSettings.PercentStyleToggle = LoadStyleToggleFromXML(oDMVBLib.iXML(0).GNode("PercentStyleToggle"), vUserSettings.Styles)
            ' MultipleSTyleToggle has the same spelling, capital T included, here and in
            ' BuildUserSettingsXML. XML names are case-sensitive, so the two spellings must stay
            ' identical.
            vUserSettings.MultipleStyleToggle = LoadStyleToggleFromXML(oDMVBLib.iXML(0).GNode("MultipleSTyleToggle"), vUserSettings.Styles)
            vUserSettings.DateStyleToggle = LoadStyleToggleFromXML(oDMVBLib.iXML(0).GNode("DateStyleToggle"), vUserSettings.Styles)
            vUserSettings.BinaryStyleToggle = LoadStyleToggleFromXML(oDMVBLib.iXML(0).GNode("BinaryStyleToggle"), vUserSettings.Styles)

            vUserSettings.UnderlineStyleToggle = LoadStyleToggleFromXML(oDMVBLib.iXML(0).GNode("UnderlineStyleToggle"), vUserSettings.Styles)
            vUserSettings.CenterStyleToggle = LoadStyleToggleFromXML(oDMVBLib.iXML(0).GNode("CenterStyleToggle"), vUserSettings.Styles)
            vUserSettings.HAlignStyleToggle = LoadStyleToggleFromXML(oDMVBLib.iXML(0).GNode("HAlignStyleToggle"), vUserSettings.Styles)
            vUserSettings.VAlignStyleToggle = LoadStyleToggleFromXML(oDMVBLib.iXML(0).GNode("VAlignStyleToggle"), vUserSettings.Styles)
            vUserSettings.BorderStyleToggle = LoadStyleToggleFromXML(oDMVBLib.iXML(0).GNode("BorderStyleToggle"), vUserSettings.Styles)
            vUserSettings.CellColorStyleToggle = LoadStyleToggleFromXML(oDMVBLib.iXML(0).GNode("CellColorStyleToggle"), vUserSettings.Styles)

            vUserSettings.MyStyleToggle1 = LoadStyleToggleFromXML(oDMVBLib.iXML(0).GNode("MyStyleToggle1"), vUserSettings.Styles)
            vUserSettings.MyStyleToggle2 = LoadStyleToggleFromXML(oDMVBLib.iXML(0).GNode("MyStyleToggle2"), vUserSettings.Styles)
            vUserSettings.MyStyleToggle3 = LoadStyleToggleFromXML(oDMVBLib.iXML(0).GNode("MyStyleToggle3"), vUserSettings.Styles)
            vUserSettings.MyStyleToggle4 = LoadStyleToggleFromXML(oDMVBLib.iXML(0).GNode("MyStyleToggle4"), vUserSettings.Styles)
            vUserSettings.MyStyleToggle5 = LoadStyleToggleFromXML(oDMVBLib.iXML(0).GNode("MyStyleToggle5"), vUserSettings.Styles)
            vUserSettings.MyStyleToggle6 = LoadStyleToggleFromXML(oDMVBLib.iXML(0).GNode("MyStyleToggle6"), vUserSettings.Styles)
            vUserSettings.MyStyleToggle7 = LoadStyleToggleFromXML(oDMVBLib.iXML(0).GNode("MyStyleToggle7"), vUserSettings.Styles)
            vUserSettings.MyStyleToggle8 = LoadStyleToggleFromXML(oDMVBLib.iXML(0).GNode("MyStyleToggle8"), vUserSettings.Styles)
            vUserSettings.MyStyleToggle9 = LoadStyleToggleFromXML(oDMVBLib.iXML(0).GNode("MyStyleToggle9"), vUserSettings.Styles)
            vUserSettings.MyStyleToggle10 = LoadStyleToggleFromXML(oDMVBLib.iXML(0).GNode("MyStyleToggle10"), vUserSettings.Styles)
            vUserSettings.MyStyleToggle11 = LoadStyleToggleFromXML(oDMVBLib.iXML(0).GNode("MyStyleToggle11"), vUserSettings.Styles)
            vUserSettings.MyStyleToggle12 = LoadStyleToggleFromXML(oDMVBLib.iXML(0).GNode("MyStyleToggle12"), vUserSettings.Styles)
            vUserSettings.MyStyleToggle13 = LoadStyleToggleFromXML(oDMVBLib.iXML(0).GNode("MyStyleToggle13"), vUserSettings.Styles)
            vUserSettings.MyStyleToggle14 = LoadStyleToggleFromXML(oDMVBLib.iXML(0).GNode("MyStyleToggle14"), vUserSettings.Styles)
            vUserSettings.MyStyleToggle15 = LoadStyleToggleFromXML(oDMVBLib.iXML(0).GNode("MyStyleToggle15"), vUserSettings.Styles)
            ' The table style toggle loader finds each toggle by this name and throws when it is
            ' absent, which ends the load.
            vUserSettings.MyTableStyleToggle1 = LoadTableStyleToggleFromXML("MyTableStyleToggle1", vUserSettings.TableStyles)
            vUserSettings.MyTableStyleToggle2 = LoadTableStyleToggleFromXML("MyTableStyleToggle2", vUserSettings.TableStyles)
            vUserSettings.MyTableStyleToggle3 = LoadTableStyleToggleFromXML("MyTableStyleToggle3", vUserSettings.TableStyles)
            vUserSettings.MyTableStyleToggle4 = LoadTableStyleToggleFromXML("MyTableStyleToggle4", vUserSettings.TableStyles)
            vUserSettings.MyTableStyleToggle5 = LoadTableStyleToggleFromXML("MyTableStyleToggle5", vUserSettings.TableStyles)

            ' Row/column styles
            vUserSettings.RowStyleToggle1 = LoadRowColumnStyleToggleFromXML("RowStyleToggle1", vUserSettings.RowColumnStyles)
            ' Unlike the table style toggles, a missing row or column style toggle is only logged
            ' and replaced with an empty default toggle.
            vUserSettings.ColumnStyleToggle1 = LoadRowColumnStyleToggleFromXML("ColumnStyleToggle1", vUserSettings.RowColumnStyles)

            Return vUserSettings

        Catch ex As Exception
            ' Any failure in the reads above ends here: it is logged as a warning and Nothing is
            ' returned, the same result LoadUserSettings gives for an unreadable file.
            Logger.LogWarning("There was an error importing your preferences.", ex, 3)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' A style toggle element: its Name and AccessLevel, and the Style elements under it naming its
    ''' styles, resolved through vStyles in document order; a name vStyles lacks is skipped.
    ''' </summary>
    Private Function LoadStyleToggleFromXML(ByVal vNode As Xml.Linq.XElement, ByVal vStyles As cStyles) As cStyleToggle
        ' Here AccessLevel goes through CInt directly, so an empty attribute throws, unlike the
        ' Val-based reads in the other loaders. Descendants finds Style elements at any depth
        ' under the toggle. Their text is the FriendlyName that BuildUserSettingsXML writes for
        ' each member.
        Dim vStyleToggle As New cStyleToggle(oDMVBLib.iString.TranslateIntoSymbol(oDMVBLib.iXML(0).GAttr("Name", vNode)), CInt(oDMVBLib.iXML(0).GAttr("AccessLevel", vNode)))
        For Each vStyleNode As Xml.Linq.XElement In vNode.Descendants("Style")
            Dim vStyle As cStyle = vStyles.Item(vStyleNode.Value)
            If vStyle IsNot Nothing Then vStyleToggle.Styles.Add(vStyle)
        Next
        ' Reading its Name made the toggle element the cursor: back up to UserSettings.
        oDMVBLib.iXML(0).WNode("", vUp:=True)
        Return vStyleToggle
    End Function

    ''' <summary>
    ''' A number toggle element (indents, row heights, colours): its Name and AccessLevel, the
    ''' Setting elements it cycles through and the LookFor elements it matches, in document order.
    ''' </summary>
    Private Function LoadLongToggleFromXML(ByVal vNode As Xml.Linq.XElement) As cLongToggle
        Dim vLongToggle As New cLongToggle
        vLongToggle.Name = oDMVBLib.iString.TranslateIntoSymbol(oDMVBLib.iXML(0).GAttr("Name", vNode))
        ' AccessLevel passes through Val before CInt, so an empty or missing attribute reads as 0
        ' instead of throwing; for example, Val("2") gives 2 and Val("") gives 0.
        vLongToggle.AccessLevel = CInt(Val(oDMVBLib.iXML(0).GAttr("AccessLevel", vNode)))
        ' Settings and LookFors are gathered in two separate passes, so only the order within each
        ' kind matters, not how the two kinds are interleaved in the file. Every entry must be
        ' numeric for CInt.
        For Each vSettingNode As Xml.Linq.XElement In vNode.Descendants("Setting")
            vLongToggle.Settings.Add(CInt(vSettingNode.Value))
        Next
        For Each vLookForNode As Xml.Linq.XElement In vNode.Descendants("LookFor")
            vLongToggle.LookFors.Add(CInt(vLookForNode.Value))
        Next
        ' Steps back up to UserSettings, as LoadStyleToggleFromXML does, so the caller's next
        ' GNode starts from there.
        oDMVBLib.iXML(0).WNode("", vUp:=True)
        Return vLongToggle
    End Function

    ''' <summary>
    ''' Finds the named toggle itself and throws ApplicationException when it is missing;
    ''' LoadUserSettingsFromXML's handler turns that into a failed load. The toggle holds a nested
    ''' TableStyles element, and each TableStyle entry inside it is the Name of a table style,
    ''' resolved through vTableStyles in file order.
    ''' </summary>
    Private Function LoadTableStyleToggleFromXML(ByVal vNodeName As String, ByVal vTableStyles As StyleBaseCollection) As cTableStyleToggle

        Dim vtableStyleToggleXNode As Xml.Linq.XElement = oDMVBLib.iXML(0).GNode(vNodeName)
        If (vtableStyleToggleXNode Is Nothing) Then
            Throw New ApplicationException($"Table style node {vNodeName} does not exist.")
        End If
        ' GAttr on the toggle element makes it the cursor, so the AccessLevel read without a node
        ' comes from the same element; CInt means that attribute must be present and numeric.
        Dim vTableStyleToggle As New cTableStyleToggle(oDMVBLib.iString.TranslateIntoSymbol(oDMVBLib.iXML(0).GAttr("Name", vtableStyleToggleXNode)), CInt(oDMVBLib.iXML(0).GAttr("AccessLevel")))
        ' WNode enters the toggle's own nested TableStyles element, and gNodes fills oNodes with
        ' its TableStyle children. When there are none, oNodes is Nothing and the toggle keeps an
        ' empty list.
        oDMVBLib.iXML(0).WNode(dmTableStylesNode)
        oDMVBLib.iXML(0).gNodes("TableStyle")
        If oDMVBLib.iXML(0).oNodes IsNot Nothing Then
            Dim k As Integer
            For k = 0 To oDMVBLib.iXML(0).oNodes.Count - 1
                vTableStyleToggle.Styles.Add(vTableStyles.Item(oDMVBLib.iXML(0).oNodes(k).NodeTypedValue))
            Next
        End If
        ' Two steps up are needed, first out of the nested TableStyles element and then out of the
        ' toggle, to leave the cursor on UserSettings.
        oDMVBLib.iXML(0).WNode("", vUp:=True)
        oDMVBLib.iXML(0).WNode("", vUp:=True)

        Return vTableStyleToggle

    End Function

    ''' <summary>
    ''' Returns a default toggle rather than failing when the element is missing. The default name
    ''' depends on vNodeName: RowStyleToggle1, in any letter case, gives "Every Other Row
    ''' SmartCycle", and any other name gives the column one. The default has access level 0 and no
    ''' styles.
    ''' </summary>
    Private Function LoadRowColumnStyleToggleFromXML(ByVal vNodeName As String, ByVal vRowColumnStyles As StyleBaseCollection) As cRowColumnStyleToggle

        Dim vRowColStyleToggleXNode As Xml.Linq.XElement = oDMVBLib.iXML(0).GNode(vNodeName)
        If vRowColStyleToggleXNode Is Nothing Then

            Logger.LogWarning($"Row/Column style xml node {vNodeName} does not exist.")

            Dim defaultName = If(vNodeName.EqualsIgnoreCase("RowStyleToggle1"), "Every Other Row SmartCycle", "Every Other Column SmartCycle")

            Return New cRowColumnStyleToggle(defaultName, 0)
        Else
            Dim name = oDMVBLib.iString.TranslateIntoSymbol(oDMVBLib.iXML(0).GAttr("Name", vRowColStyleToggleXNode))
            ' As in the table style loader, reading Name with the element makes it the cursor, so
            ' AccessLevel is read from the same element.
            Dim accessLevel = CInt(oDMVBLib.iXML(0).GAttr("AccessLevel"))
            Dim rowColumnStyleToggle As New cRowColumnStyleToggle(name, accessLevel)

            ' Members sit in a nested RowColumnStyles element. Each RowColumnStyle entry is a name
            ' resolved through vRowColumnStyles in file order.
            oDMVBLib.iXML(0).WNode("RowColumnStyles")
            oDMVBLib.iXML(0).gNodes("RowColumnStyle")
            If oDMVBLib.iXML(0).oNodes IsNot Nothing Then

                For k As Integer = 0 To oDMVBLib.iXML(0).oNodes.Count - 1
                    rowColumnStyleToggle.Styles.Add(vRowColumnStyles.Item(oDMVBLib.iXML(0).oNodes(k).NodeTypedValue))
                Next
            End If

            ' The two steps up leave the nested element and then the toggle, returning the cursor
            ' to UserSettings.
            oDMVBLib.iXML(0).WNode("", vUp:=True)
            oDMVBLib.iXML(0).WNode("", vUp:=True)

            Return rowColumnStyleToggle
        End If
    End Function

    ''' <summary>
    ''' A long toggle with no settings or look-fors yet.
    ''' </summary>
    Private Function NewLongToggle(ByVal vName As String, ByVal vAccessLevel As DMVBLibB.iEnum.ConstAccessLevel) As cLongToggle
        Dim vLongToggle As New cLongToggle
        vLongToggle.Name = vName
        vLongToggle.AccessLevel = vAccessLevel
        Return vLongToggle
    End Function

    ''' <summary>
    ''' The Styles element: one Style element a style, holding the style as JSON (its JsonProperty
    ''' names), as the settings store keeps it.
    ''' </summary>
    Private Function LoadStylesFromXML() As cStyles
        Dim vStyles As New cStyles
        ' Only direct Style children of Styles are read, in file order, each deserialized from its
        ' JSON text by Newtonsoft. A missing Styles element throws here and fails the load.
        For Each vNode As Xml.Linq.XElement In oDMVBLib.iXML(0).GNode(dmStylesNode).Elements(dmStyleTag)
            vStyles.Add(Newtonsoft.Json.JsonConvert.DeserializeObject(Of cStyle)(vNode.Value))
        Next
        Return vStyles
    End Function

    ''' <summary>
    ''' The TableStyles element: one TableStyle element a table style, its part styles named in
    ''' attributes and found in vUserSettings.Styles.
    ''' </summary>
    Private Function LoadTableStylesFromXML(ByVal vUserSettings As cUserSettings) As StyleBaseCollection
        Dim vTableStyles As New StyleBaseCollection
        Dim vXML = oDMVBLib.iXML(0)
        ' Each TableStyle element becomes one cTableStyle, with its five part styles taken from
        ' name attributes. An empty attribute gives Nothing for that part, and AccessLevel goes
        ' through Val, so a missing value reads as 0.
        For Each vNode As Xml.Linq.XElement In vXML.GNode(dmTableStylesNode).Elements("TableStyle")
            vTableStyles.Add(New cTableStyle(oDMVBLib.iString.TranslateIntoSymbol(vXML.GAttr("Name", vNode)),
                                             StyleFromXMLAttribute(vUserSettings, vNode, "TopRowStyle"),
                                             StyleFromXMLAttribute(vUserSettings, vNode, "BottomRowStyle"),
                                             StyleFromXMLAttribute(vUserSettings, vNode, "LeftColumnStyle"),
                                             StyleFromXMLAttribute(vUserSettings, vNode, "RightColumnStyle"),
                                             StyleFromXMLAttribute(vUserSettings, vNode, "InteriorStyle"),
                                             CInt(Val(vXML.GAttr("AccessLevel", vNode)))))
        Next
        Return vTableStyles
    End Function

    ''' <summary>
    ''' The RowColumnStyles element: one RowColumnStyle element a style, its two styles named in
    ''' attributes and found in vUserSettings.Styles.
    ''' </summary>
    Private Function LoadRowColumnStylesFromXML(ByVal vUserSettings As cUserSettings) As StyleBaseCollection
        Dim vRowColumnStyles As New StyleBaseCollection
        Dim vXML = oDMVBLib.iXML(0)
        ' Each RowColumnStyle element yields a style with its first and second styles looked up by
        ' name; an empty name gives Nothing, and a missing AccessLevel reads as 0.
        For Each vNode As Xml.Linq.XElement In vXML.GNode("RowColumnStyles").Elements("RowColumnStyle")
            vRowColumnStyles.Add(New cRowColumnStyle(oDMVBLib.iString.TranslateIntoSymbol(vXML.GAttr("Name", vNode)),
                                                     StyleFromXMLAttribute(vUserSettings, vNode, "FirstStyle"),
                                                     StyleFromXMLAttribute(vUserSettings, vNode, "SecondStyle"),
                                                     CInt(Val(vXML.GAttr("AccessLevel", vNode)))))
        Next
        Return vRowColumnStyles
    End Function

    ''' <summary>
    ''' Pairs with StyleName: an empty attribute means no style and gives Nothing, while any other
    ''' text is looked up by name in vUserSettings.Styles. For example, InteriorStyle="" gives a
    ''' Nothing interior, which StyleName writes back as "" on the next save.
    ''' </summary>
    Private Function StyleFromXMLAttribute(ByVal vUserSettings As cUserSettings, ByVal vNode As Xml.Linq.XElement, ByVal vAttribute As String) As cStyle
        Dim vName As String = oDMVBLib.iXML(0).GAttr(vAttribute, vNode)
        Return If(vName = "", Nothing, vUserSettings.Styles.Item(vName))
    End Function

    ''' <summary>
    ''' Writes the settings into iXML(0) in the layout LoadUserSettingsFromXML reads: a UserSettings
    ''' element under the document's root, holding the styles, one element a value, one element a
    ''' tool with its values in attributes, and the toggles.
    ''' </summary>
    Private Sub BuildUserSettingsXML(ByVal vUserSettings As cUserSettings)
        Dim vXML = oDMVBLib.iXML(0)
        ' ClearAll runs first so the document holds only this tree, then DMHeader is written
        ' before UserSettings is opened. Every OElem below is closed by a CElem with the same
        ' name, and UserSettings is closed last.
        vXML.ClearAll()
        vXML.DMHeader()
        vXML.OElem("UserSettings")

        vXML.OElem(dmStylesNode)
        ' Styles are written first, as JSON text in one Style element each, in the order the
        ' collection enumerates them.
        For Each vStyle As cStyle In vUserSettings.Styles
            vXML.Elem(dmStyleTag, Newtonsoft.Json.JsonConvert.SerializeObject(vStyle))
        Next
        vXML.CElem(dmStylesNode)
        vXML.OElem(dmTableStylesNode)
        For Each vTableStyle As cTableStyle In vUserSettings.TableStyles
            vXML.OElem("TableStyle")
            ' Name and AccessLevel are written as plain text, and each part style is written by
            ' its FriendlyName through StyleName, so a part with no style becomes an empty
            ' attribute.
            vXML.Attr("Name", vTableStyle.Name)
            vXML.Attr("AccessLevel", CStr(vTableStyle.AccessLevel))
            vXML.Attr("TopRowStyle", StyleName(vTableStyle.TopRowStyle))
            vXML.Attr("BottomRowStyle", StyleName(vTableStyle.BottomRowStyle))
            vXML.Attr("LeftColumnStyle", StyleName(vTableStyle.LeftColumnStyle))
            vXML.Attr("RightColumnStyle", StyleName(vTableStyle.RightColumnStyle))
            vXML.Attr("InteriorStyle", StyleName(vTableStyle.InteriorStyle))
            vXML.CElem("TableStyle")
        Next
        vXML.CElem(dmTableStylesNode)
        vXML.OElem("RowColumnStyles")
        For Each vRowColumnStyle As cRowColumnStyle In vUserSettings.RowColumnStyles
            vXML.OElem("RowColumnStyle")
            vXML.Attr("Name", vRowColumnStyle.Name)
            vXML.Attr("AccessLevel", CStr(vRowColumnStyle.AccessLevel))
            ' Row/column styles store their two styles by FriendlyName the same way;
            ' LoadRowColumnStylesFromXML resolves them through Styles.
            vXML.Attr("FirstStyle", StyleName(vRowColumnStyle.FirstStyle))
            vXML.Attr("SecondStyle", StyleName(vRowColumnStyle.SecondStyle))
            vXML.CElem("RowColumnStyle")
        Next
        vXML.CElem("RowColumnStyles")

        ' Each single value gets its own element. Booleans are written by CStr as "True" or
        ' "False", which both CBool and ConvertToBool read back.
        vXML.Elem("DMPaintbrushStyle", StyleName(vUserSettings.DMPaintbrushStyle))
        vXML.Elem("SheetStyle", StyleName(vUserSettings.SheetStyle))
        vXML.Elem("ErrorMsg", vUserSettings.ErrorMsg)
        vXML.Elem("QuickMultiplyDefaultValue", CStr(vUserSettings.QuickMultiplyDefaultValue))
        vXML.Elem("QuickDivideDefaultValue", CStr(vUserSettings.QuickDivideDefaultValue))
        vXML.Elem("ZoomInterval", CStr(vUserSettings.ZoomInterval))
        ' Writes the modeling tools elements into the UserSettings element that is still open,
        ' through the same helper.
        BuildModelingToolsUserSettingsXml(vUserSettings.ModelingToolsUserSettings)
        vXML.Elem("ClearConditionalFormats", CStr(vUserSettings.bClearConditionalFormats))
        vXML.Elem("SameNumFormatOnIncDecDecimal", CStr(vUserSettings.bSameNumFormatOnIncDecDecimal))
        vXML.Elem("UseIfError", CStr(vUserSettings.bUseIfError))
        vXML.Elem("bAutoColorOn", CStr(vUserSettings.bAutoColorOn))
        vXML.Elem(dmAutoColorHyperlinksNode, CStr(vUserSettings.bAutoColorHyperlinks))
        vXML.Elem(dmAutoColorTextNode, CStr(vUserSettings.bAutoColorText))
        vXML.Elem(dmAutoColorDateNode, CStr(vUserSettings.bAutoColorDate))
        vXML.Elem(dmAutoColorBelreVoFormulaNode, CStr(vUserSettings.bAutoColorBelreVoFormula))
        vXML.Elem(dmInputColorNode, CStr(vUserSettings.InputColor))
        vXML.Elem(dmFormulaColorNode, CStr(vUserSettings.FormulaColor))
        vXML.Elem(dmWksLinkColorNode, CStr(vUserSettings.WksLinkColor))
        vXML.Elem(dmWkbLinkColorNode, CStr(vUserSettings.WkbLinkColor))
        vXML.Elem(dmHyperLinkColorNode, CStr(vUserSettings.HyperLinkColor))
        vXML.Elem(dmContextLinkColorNode, CStr(vUserSettings.ContextLinkColor))
        vXML.Elem(dmPartialInputColorNode, CStr(vUserSettings.PartialInputColor))
        vXML.Elem(dmDummyNumberColorNode, CStr(vUserSettings.DummyNumberColor))
        vXML.Elem(dmAuditableBelreVoFormulaColorNode, CStr(vUserSettings.AuditableBelreVoFormulaColor))
        vXML.Elem(dmOtherBelreVoFormulaColorNode, CStr(vUserSettings.OtherBelreVoFormulaColor))
        vXML.Elem("UndoCellMax", CStr(vUserSettings.UndoCellMax))
        ' The undo flags reuse the style-attribute constants as element names; each name here
        ' matches the one the loader reads for the same flag.
        vXML.Elem(dmFontName, CStr(vUserSettings.bUndoFontName))
        vXML.Elem("FontSize", CStr(vUserSettings.bUndoFontSize))
        vXML.Elem(dmFontColor, CStr(vUserSettings.bUndoFontColor))
        vXML.Elem("FontStyle", CStr(vUserSettings.bUndoFontStyle))
        vXML.Elem(dmUnderLine, CStr(vUserSettings.bUndoUnderline))
        vXML.Elem("Strikethrough", CStr(vUserSettings.bUndoStrikethrough))
        vXML.Elem("Scripts", CStr(vUserSettings.bUndoScripts))
        vXML.Elem("HorizAlign", CStr(vUserSettings.bUndoHorizAlign))
        vXML.Elem("VertAlign", CStr(vUserSettings.bUndoVertAlign))
        vXML.Elem(dmOrientation, CStr(vUserSettings.bUndoOrientation))
        vXML.Elem(dmIndents, CStr(vUserSettings.bUndoIndents))
        vXML.Elem(dmShrinkToFit, CStr(vUserSettings.bUndoShrinkToFit))
        vXML.Elem(dmWrapText, CStr(vUserSettings.bUndoWrapText))
        vXML.Elem(dmNumberFormat, CStr(vUserSettings.bUndoNumberFormat))
        vXML.Elem("Borders", CStr(vUserSettings.bUndoBorders))
        vXML.Elem(dmCellColor, CStr(vUserSettings.bUndoCellColor))
        vXML.Elem("Formula", CStr(vUserSettings.bUndoFormula))
        vXML.Elem("DisableF1", CStr(vUserSettings.bDisableF1))
        vXML.Elem("BloatedXLBWarning", CStr(vUserSettings.bBloatedXLBWarning))

        ' Each tool becomes one element whose values are attributes. These are the same names the
        ' loader's GAttr calls read after stepping into that element.
        vXML.OElem("SmartCopyRight")
        vXML.Attr("Intervals", vUserSettings.SmartCopyRightIntervals)
        vXML.Attr("IntervalValues", CStr(vUserSettings.SmartCopyRightIntervalValue))
        vXML.Attr("Rule", vUserSettings.SmartCopyRightRule)
        vXML.Attr("Skip", CStr(vUserSettings.bSmartCopyRightSkip))
        vXML.Attr("Formulas", CStr(vUserSettings.bSmartCopyRightFormulas))
        vXML.Attr("Values", CStr(vUserSettings.bSmartCopyRightValues))
        vXML.Attr("Text", CStr(vUserSettings.bSmartCopyRightText))
        vXML.Attr("OP", vUserSettings.SmartCopyRightOp)
        vXML.Attr("Value", vUserSettings.SmartCopyRightValue)
        vXML.Attr("Format", CStr(vUserSettings.bSmartCopyRightFormat))
        vXML.Attr("Adjust", CStr(vUserSettings.bSmartCopyRightAdjust))
        vXML.Attr("Show", CStr(vUserSettings.bSmartCopyRightShow))
        vXML.CElem("SmartCopyRight")
        vXML.OElem("SmartCopyDown")
        vXML.Attr("Intervals", vUserSettings.SmartCopyDownIntervals)
        vXML.Attr("IntervalValues", CStr(vUserSettings.SmartCopyDownIntervalValue))
        vXML.Attr("Rule", vUserSettings.SmartCopyDownRule)
        vXML.Attr("Skip", CStr(vUserSettings.bSmartCopyDownSkip))
        vXML.Attr("Formulas", CStr(vUserSettings.bSmartCopyDownFormulas))
        vXML.Attr("Values", CStr(vUserSettings.bSmartCopyDownValues))
        vXML.Attr("Text", CStr(vUserSettings.bSmartCopyDownText))
        vXML.Attr("OP", vUserSettings.SmartCopyDownOp)
        vXML.Attr("Value", vUserSettings.SmartCopyDownValue)
        vXML.Attr("Format", CStr(vUserSettings.bSmartCopyDownFormat))
        vXML.Attr("Adjust", CStr(vUserSettings.bSmartCopyDownAdjust))
        vXML.Attr("Show", CStr(vUserSettings.bSmartCopyDownShow))
        vXML.Attr("StopAtSum", CStr(vUserSettings.bSmartCopyDownStopAtSum))
        vXML.CElem("SmartCopyDown")
        vXML.OElem("SmartFillDates")
        ' The dates are written only when SmartFillDatesSettingAvailable is True. Otherwise both
        ' are left out, and the loader reads that back as unavailable.
        If vUserSettings.SmartFillDatesSettingAvailable Then
            vXML.Attr("StartDate", vUserSettings.SmartFillDatesStartDate.ToShortDateString())
            vXML.Attr("EndDate", vUserSettings.SmartFillDatesEndDate.ToShortDateString())
        End If
        vXML.Attr("DateUnit", vUserSettings.SmartFillDatesDateUnit)
        vXML.Attr(dmStyleTag, StyleName(vUserSettings.SmartFillDatesStyle))
        vXML.Attr("Across", CStr(vUserSettings.bSmartFillDatesAcross))
        vXML.Attr("Spacing", CStr(vUserSettings.SmartFillDatesSpacing))
        vXML.Attr("Show", CStr(vUserSettings.bSmartFillDatesShow))
        vXML.CElem("SmartFillDates")
        vXML.OElem("SmartFillNumbers")
        vXML.Attr("StartValue", CStr(vUserSettings.SmartFillNumbersStartValue))
        vXML.Attr("EndValue", CStr(vUserSettings.SmartFillNumbersEndValue))
        vXML.Attr("Interval", CStr(vUserSettings.SmartFillNumbersInterval))
        vXML.Attr("Type", CStr(CShort(vUserSettings.SmartFillNumbersType)))
        vXML.Attr(dmStyleTag, StyleName(vUserSettings.SmartFillNumbersStyle))
        vXML.Attr("Across", CStr(vUserSettings.bSmartFillNumbersAcross))
        vXML.Attr("Spacing", CStr(vUserSettings.SmartFillNumbersSpacing))
        vXML.Attr("Show", CStr(vUserSettings.bSmartFillNumbersShow))
        vXML.CElem("SmartFillNumbers")
        vXML.OElem("SmartFmlaRowSpacing")
        vXML.Attr("FmlaRows", CStr(vUserSettings.SmartFmlaRowSpacingFmlaRows))
        vXML.Attr("ReferenceRows", CStr(vUserSettings.SmartFmlaRowSpacingReferenceRows))
        vXML.Attr("Show", CStr(vUserSettings.bSmartFmlaRowSpacingShow))
        vXML.CElem("SmartFmlaRowSpacing")
        vXML.OElem("SmartFmlaColSpacing")
        vXML.Attr("FmlaCols", CStr(vUserSettings.SmartFmlaColSpacingFmlaCols))
        vXML.Attr("ReferenceCols", CStr(vUserSettings.SmartFmlaColSpacingReferenceCols))
        vXML.Attr("Show", CStr(vUserSettings.bSmartFmlaColSpacingShow))
        vXML.CElem("SmartFmlaColSpacing")
        ' PasteRowColInfo is always written, so after one save the loader reads it instead of
        ' falling back to LoadDefaultPasteRowColumnInfoSettings.
        vXML.OElem("PasteRowColInfo")
        vXML.Attr("Rows", CStr(vUserSettings.bPasteRowInfo))
        vXML.Attr("Cols", CStr(vUserSettings.bPasteColInfo))
        vXML.Attr(dmSize, CStr(vUserSettings.bPasteRowColSize))
        vXML.Attr("Hidden", CStr(vUserSettings.bPasteRowColHiddenState))
        vXML.Attr("Grouped", CStr(vUserSettings.bPasteRowColGroupedState))
        vXML.Attr("Show", CStr(vUserSettings.bPasteRowColInfoShow))
        vXML.CElem("PasteRowColInfo")

        ' Each long toggle gets Name and AccessLevel attributes, then one Setting element for each
        ' setting, followed by one LookFor element for each look-for; LoadLongToggleFromXML
        ' gathers the two kinds separately. A toggle that is Nothing is skipped and leaves no
        ' element at all.
        For Each vToggle In {("IndentToggle", vUserSettings.IndentToggle), ("RightIndentToggle", vUserSettings.RightIndentToggle),
                             ("RowHeightToggle", vUserSettings.RowHeightToggle), ("ColWidthToggle", vUserSettings.ColWidthToggle),
                             ("MyColorToggle1", vUserSettings.MyColorToggle1), ("MyColorToggle2", vUserSettings.MyColorToggle2),
                             ("MyColorToggle3", vUserSettings.MyColorToggle3), ("MyColorToggle4", vUserSettings.MyColorToggle4),
                             ("MyColorToggle5", vUserSettings.MyColorToggle5)}
            If vToggle.Item2 Is Nothing Then Continue For
            vXML.OElem(vToggle.Item1)
            vXML.Attr("Name", vToggle.Item2.Name)
            ' AccessLevel is written as its integer value, so both the CInt reads and the
            ' Val-based reads can parse it.
            vXML.Attr("AccessLevel", CStr(CInt(vToggle.Item2.AccessLevel)))
            For Each vSetting In vToggle.Item2.Settings
                vXML.Elem("Setting", CStr(vSetting))
            Next
            For Each vLookFor In vToggle.Item2.LookFors
                vXML.Elem("LookFor", CStr(vLookFor))
            Next
            vXML.CElem(vToggle.Item1)
        Next
        ' Style toggles write each member's FriendlyName as a Style child, the name
        ' LoadStyleToggleFromXML looks up in Styles. The element names here are the ones the
        ' loader passes to GNode.
        For Each vToggle In {("GeneralStyleToggle", vUserSettings.GeneralStyleToggle), ("CurrencyStyleToggle", vUserSettings.CurrencyStyleToggle),
                             ("PercentStyleToggle", vUserSettings.PercentStyleToggle), ("MultipleSTyleToggle", vUserSettings.MultipleStyleToggle),
                             ("DateStyleToggle", vUserSettings.DateStyleToggle), ("BinaryStyleToggle", vUserSettings.BinaryStyleToggle),
                             ("UnderlineStyleToggle", vUserSettings.UnderlineStyleToggle), ("CenterStyleToggle", vUserSettings.CenterStyleToggle),
                             ("HAlignStyleToggle", vUserSettings.HAlignStyleToggle), ("VAlignStyleToggle", vUserSettings.VAlignStyleToggle),
                             ("BorderStyleToggle", vUserSettings.BorderStyleToggle), ("CellColorStyleToggle", vUserSettings.CellColorStyleToggle),
                             ("MyStyleToggle1", vUserSettings.MyStyleToggle1), ("MyStyleToggle2", vUserSettings.MyStyleToggle2),
                             ("MyStyleToggle3", vUserSettings.MyStyleToggle3), ("MyStyleToggle4", vUserSettings.MyStyleToggle4),
                             ("MyStyleToggle5", vUserSettings.MyStyleToggle5), ("MyStyleToggle6", vUserSettings.MyStyleToggle6),
                             ("MyStyleToggle7", vUserSettings.MyStyleToggle7), ("MyStyleToggle8", vUserSettings.MyStyleToggle8),
                             ("MyStyleToggle9", vUserSettings.MyStyleToggle9), ("MyStyleToggle10", vUserSettings.MyStyleToggle10),
                             ("MyStyleToggle11", vUserSettings.MyStyleToggle11), ("MyStyleToggle12", vUserSettings.MyStyleToggle12),
                             ("MyStyleToggle13", vUserSettings.MyStyleToggle13), ("MyStyleToggle14", vUserSettings.MyStyleToggle14),
                             ("MyStyleToggle15", vUserSettings.MyStyleToggle15)}
            If vToggle.Item2 Is Nothing Then Continue For
            vXML.OElem(vToggle.Item1)
            vXML.Attr("Name", vToggle.Item2.Name)
            vXML.Attr("AccessLevel", CStr(CInt(vToggle.Item2.AccessLevel)))
            For Each vStyle As cStyle In vToggle.Item2.Styles
                vXML.Elem(dmStyleTag, vStyle.FriendlyName)
            Next
            vXML.CElem(vToggle.Item1)
        Next
        ' Table and row/column toggles share one loop. Item2 and Item3 give the nested collection
        ' element and its entry name, and Item4 is the toggle cast to StyleToggleBase so both
        ' kinds expose Name, AccessLevel and Styles. Members are written by StyleBase.Name,
        ' matching what the loaders resolve through TableStyles and RowColumnStyles.
        For Each vToggle In {("MyTableStyleToggle1", dmTableStylesNode, "TableStyle", CType(vUserSettings.MyTableStyleToggle1, StyleToggleBase)),
                             ("MyTableStyleToggle2", dmTableStylesNode, "TableStyle", CType(vUserSettings.MyTableStyleToggle2, StyleToggleBase)),
                             ("MyTableStyleToggle3", dmTableStylesNode, "TableStyle", CType(vUserSettings.MyTableStyleToggle3, StyleToggleBase)),
                             ("MyTableStyleToggle4", dmTableStylesNode, "TableStyle", CType(vUserSettings.MyTableStyleToggle4, StyleToggleBase)),
                             ("MyTableStyleToggle5", dmTableStylesNode, "TableStyle", CType(vUserSettings.MyTableStyleToggle5, StyleToggleBase)),
                             ("RowStyleToggle1", "RowColumnStyles", "RowColumnStyle", CType(vUserSettings.RowStyleToggle1, StyleToggleBase)),
                             ("ColumnStyleToggle1", "RowColumnStyles", "RowColumnStyle", CType(vUserSettings.ColumnStyleToggle1, StyleToggleBase))}
            If vToggle.Item4 Is Nothing Then Continue For
            vXML.OElem(vToggle.Item1)
            vXML.Attr("Name", vToggle.Item4.Name)
            vXML.Attr("AccessLevel", CStr(CInt(vToggle.Item4.AccessLevel)))
            vXML.OElem(vToggle.Item2)
            For Each vStyle As StyleBase In vToggle.Item4.Styles
                vXML.Elem(vToggle.Item3, vStyle.Name)
            Next
            vXML.CElem(vToggle.Item2)
            vXML.CElem(vToggle.Item1)
        Next
        vXML.CElem("UserSettings")
    End Sub

    ''' <summary>
    ''' Turns a missing style into "" so the attribute or element is still written;
    ''' StyleFromXMLAttribute reads "" back as Nothing.
    ''' </summary>
    Private Function StyleName(ByVal vStyle As cStyle) As String
        Return If(vStyle Is Nothing, "", vStyle.FriendlyName)
    End Function

End Module
