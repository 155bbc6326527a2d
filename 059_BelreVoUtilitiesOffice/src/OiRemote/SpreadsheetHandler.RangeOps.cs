/*
 * Reads per-cell properties from an Excel range through COM interop, and splits cell formulas into
 * tokens. GetRangeInfo resolves an address and picks its cells. It turns the requested property
 * names and groups into one set through GetPropertySet and AddGroupToSet, then fills one RangeInfo
 * per cell. Unsupported names are recorded as errors on the builder instead of stopping the call.
 * ParseFormulas walks the formula cells and hands each to ParseCellFormula, which tokenizes the
 * formula. Above the StringOnly level, it calls GetRangeInfo again for each range token to attach
 * that range's cell values. A failure in one cell or one token is logged and skipped, so the rest
 * of the range is still returned.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.Excel;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using XL = Microsoft.Office.Interop.Excel;

namespace BelreVo.Utilities.Office.OiRemote
{
    public partial class SpreadsheetHandler : ISpreadsheetHandler
    {

        /// <summary>
        /// Get a list of properties associated with the cell
        /// </summary>
        /// <param name="address">Any parsable range address string</param>
        /// <param name="options">Range info options along with yes/no flags for what to include in the result. Properties and property groups can be combined.</param>
        /// <returns>A list with an element for each cell in the input range</returns>
        /// <exception cref="BelreVo.Utilities.Office.Excel.RangeHelpers.RangeResolverException"></exception>
        /// <exception cref="BelreVo.Utilities.Office.Excel.RangeHelpers.RangeParserException"></exception>
        [System.Diagnostics.CodeAnalysis.SuppressMessage("General", "CAC012:Don't Ignore Cpp Exception", Justification = "False positive, not a COM CallBack")]
        public List<RangeInfo> GetRangeInfo(RangeReferenceAddress address, RangeInfoOptions options = null)
        {
            // The wrapper is kept for the whole call because the busy check and the dynamic array
            // helpers used below (DynamicArrayAwareFormula, GetSpillingToRange, GetSpillParent)
            // all go through it.
            ExcelApplication excelApp = new ExcelApplication(_excelInteropApp);
            // Runs before the address is resolved or any cell is read.
            ThrowIfBusyOrInEditMode(excelApp);

            List<RangeInfo> result = new List<RangeInfo>();
            XL.Range range = GetRangeFromReferenceAddress(address);
            // This empty list is replaced in both branches below.
            List<XL.Range> cells = new List<XL.Range>();

            // Null options or a null or false flag all take the else branch, so by default only
            // cells whose Value2 is non-null are returned; for A1:A3 with only A2 filled, the
            // result has one element.
            if (options?.IncludeEmptyCells == true)
            {
                cells = range.Cells.Cast<XL.Range>().ToList();
            }
            else
            {
                cells = range.Cells.Cast<XL.Range>().Where(r => r.Value2 != null).ToList();
            }

            (var propertiesSet, var propertyGroupsNotSupported) = GetPropertySet(options);

            // SET VALUE FOR EACH OF THE SET MEMBERS
            foreach (XL.Range cell in cells)
            {
                // FIXED VALUES
                // these will be part of the return object regardless of the properties that were passwd in the parameter
                var info = new RangeInfo()
                {
                    Value = cell.Value2,
                    Address = cell.SafeGetAddress()
                };

                // The builder is created over this cell's info object, and most reads below pass
                // it a lambda, so the COM access runs inside the builder helper rather than on
                // this line.
                RangeInfoBuilder builder = new RangeInfoBuilder(info);

                // log property groups which were not supported
                foreach (var group in propertyGroupsNotSupported)
                {
                    // Unsupported groups are re-added for every cell, so each returned RangeInfo
                    // carries the same group errors.
                    var context = new RangeInfoErrorContext()
                    {
                        PropertyGroup = group
                    };

                    builder.AddError(context, "InvalidArgument", $"Property group not supported: '{group}'");
                }

                // VALUE PROPERTIES
                foreach (var propertyName in propertiesSet)
                {

                    // The set is already case-insensitive, and upper-casing here lets any spelling
                    // such as "fontColor" match the upper-case labels.
                    switch (propertyName.ToUpper())
                    {
                        case "WORKSHEETNAME":
                            info.WorksheetName = builder.TryGetObject<string>(() => cell.Worksheet.Name, "worksheetName");
                            break;

                        case "WORKBOOKNAME":
                            // A worksheet's Parent is its workbook, so this yields the name of the
                            // workbook that holds the cell.
                            info.WorkbookName = builder.TryGetObject(() => cell.Worksheet.Parent.Name, "workbookName");
                            break;

                        case "FORMULA":
                            // Read directly rather than through the builder, so no error label is
                            // attached to this property.
                            info.Formula = cell.SafeGetFormula();
                            break;

                        case "FORMULAARRAY":
                            info.FormulaArray = excelApp.DynamicArrayAwareFormula(cell);
                            break;

                        case "TEXT":
                            info.Text = cell.Text;
                            break;

                        case "ROW":
                            info.Row = cell.Row;
                            break;

                        case "COLUMN":
                            info.Column = cell.Column;
                            break;

                        case "NUMBERFORMAT":
                            info.NumberFormat = cell.NumberFormat;
                            break;

                        case "HIDDEN":
                            // True when either the whole column or the whole row is hidden; the
                            // two reads are cast to bool directly and are not wrapped in the
                            // builder, unlike ROWHIDDEN and COLUMNHIDDEN.
                            info.Hidden = (bool)cell.EntireColumn.Hidden || (bool)cell.EntireRow.Hidden;
                            break;

                        case "SPILLINGTORANGEADDRESS":
                            info.SpillingToRangeAddress = builder.TryGetObject(() =>
                            {
                                var spillingRange = excelApp.GetSpillingToRange(cell);
                                // A cell with no spill range gives an empty string rather than
                                // null; otherwise the address is in A1 style, such as "$B$2:$B$5".
                                return spillingRange == null ? "" : spillingRange.Address[ReferenceStyle: XL.XlReferenceStyle.xlA1];
                            }, "spillingToRange");
                            break;

                        case "SPILLPARENTADDRESS":
                            // Unlike the spilling-to case, this lookup is made directly and not
                            // through the builder; a missing parent also maps to an empty string.
                            var spillParentRange = excelApp.GetSpillParent(cell);
                            info.SpillParentAddress = spillParentRange == null ? "" : spillParentRange.Address[ReferenceStyle: XL.XlReferenceStyle.xlA1];
                            break;

                        case "FONTCOLOR":
                            // The number is the color value Excel reports, cast to int; FILLCOLOR
                            // below does the same with the interior.
                            info.FontColor = (int)cell.Font.Color;
                            break;

                        case "FILLCOLOR":
                            info.FillColor = (int)cell.Interior.Color;
                            break;

                        case "ROWHIDDEN":
                            // Stored as a nullable bool, so the field can hold no value instead of
                            // a default false.
                            info.RowHidden = builder.TryGetObjectAsNullableValue<bool>(() => cell.EntireRow.Hidden, "rowHidden");
                            break;

                        case "COLUMNHIDDEN":
                            info.ColumnHidden = builder.TryGetObjectAsNullableValue<bool>(() => cell.EntireColumn.Hidden, "columnHidden");
                            break;

                        case "ORIENTATION":
                            // The orientation is stored as the name of its XlOrientation member
                            // rather than as the raw number, and the two alignment cases below do
                            // the same.
                            info.Orientation = builder.TryGetObjectAsEnumName<XL.XlOrientation>(() => cell.Orientation, "orientation");
                            break;

                        case "PREFIXCHARACTER":
                            info.PrefixCharacter = builder.TryGetObject(() => cell.PrefixCharacter, "prefixCharacter");
                            break;

                        case "HORIZONTALALIGNMENT":
                            info.HorizontalAlignment = builder.TryGetObjectAsEnumName<XL.XlHAlign>(() => cell.HorizontalAlignment, "horizontalAlignment");
                            break;

                        case "VERTICALALIGNMENT":
                            info.VerticalAlignment = builder.TryGetObjectAsEnumName<XL.XlVAlign>(() => cell.VerticalAlignment, "verticalAlignment");
                            break;

                        case "INDENTLEVEL":
                            info.IndentLevel = builder.TryGetObjectAsNullableValue<int>(() => cell.IndentLevel, "indentLevel");
                            break;

                        case "HEIGHT":
                            info.Height = builder.TryGetObjectAsNullableValue<double>(() => cell.Height, "height");
                            break;

                        case "WIDTH":
                            info.Width = builder.TryGetObjectAsNullableValue<double>(() => cell.Width, "width");
                            break;

                        case "ROWHEIGHT":
                            info.RowHeight = builder.TryGetObjectAsNullableValue<double>(() => cell.RowHeight, "rowHeight");
                            break;

                        case "COLUMNWIDTH":
                            info.ColumnWidth = builder.TryGetObjectAsNullableValue<double>(() => cell.ColumnWidth, "columnWidth");
                            break;

                        case "WRAPTEXT":
                            info.WrapText = builder.TryGetObjectAsNullableValue<bool>(() => cell.WrapText, "wrapText");
                            break;

                        case "USESTANDARDWIDTH":
                            info.UseStandardWidth = builder.TryGetObjectAsNullableValue<bool>(() => cell.EntireColumn.UseStandardWidth, "useStandardWidth");
                            break;

                        case "USESTANDARDHEIGHT":
                            info.UseStandardHeight = builder.TryGetObjectAsNullableValue<bool>(() => cell.EntireRow.UseStandardHeight, "useStandardHeight");
                            break;

                        case "ALLOWEDIT":
                            // AllowEdit is a plain bool on the interop Range, so it goes through
                            // the value helper, while the variant-typed properties around it use
                            // the object helper.
                            info.AllowEdit = builder.TryGetValueAsNullableValue(() => cell.AllowEdit, "allowEdit");
                            break;

                        case "FORMULAHIDDEN":
                            info.FormulaHidden = builder.TryGetObjectAsNullableValue<bool>(() => cell.FormulaHidden, "formulaHidden");
                            break;

                        case "HASARRAY":
                            info.HasArray = builder.TryGetObjectAsNullableValue<bool>(() => cell.HasArray, "hasArray");
                            break;

                        case "HASFORMULA":
                            info.HasFormula = builder.TryGetObjectAsNullableValue<bool>(() => cell.HasFormula, "hasFormula");
                            break;

                        case "TOP":
                            info.Top = builder.TryGetObjectAsNullableValue<double>(() => cell.Top, "top");
                            break;

                        case "LEFT":
                            info.Left = builder.TryGetObjectAsNullableValue<double>(() => cell.Left, "left");
                            break;

                        case "LOCKED":
                            info.Locked = builder.TryGetObjectAsNullableValue<bool>(() => cell.Locked, "locked");
                            break;

                        case "MERGECELLS":
                            info.MergeCells = builder.TryGetObjectAsNullableValue<bool>(() => cell.MergeCells, "mergeCells");
                            break;

                        case "READINGORDER":
                            // The reading order is named by the enum type from the Word interop
                            // library.
                            info.ReadingOrder = builder.TryGetObjectAsEnumName<Microsoft.Office.Interop.Word.XlReadingOrder>(() => cell.ReadingOrder, "readingOrder");
                            break;

                        case "SHRINKTOFIT":
                            info.ShrinkToFit = builder.TryGetObjectAsNullableValue<bool>(() => cell.ShrinkToFit, "shrinkToFit");
                            break;

                        case "NUMBERFORMATLOCAL":
                            info.NumberFormatLocal = builder.TryGetObject(() => cell.NumberFormatLocal, "numberFormatLocal");
                            break;

                        case "STYLENAME":
                            // The null-conditional guards a cell whose Style is null before its
                            // Name is read.
                            info.StyleName = builder.TryGetObject(() => cell.Style?.Name, "styleName");
                            break;

                        // FORMAT
                        case "INTERIOR":
                            // Interior and Font are expanded into nested info objects by the
                            // builder, labelled "interior" and "font".
                            info.Interior = builder.GetInteriorInfo(cell.Interior, "interior");
                            break;

                        case "FONT":
                            info.Font = builder.GetFontInfo(cell.Font, "font");
                            break;

                        // BORDERS
                        case "EDGETOP":
                            // Each border case indexes Borders by the XlBordersIndex constant for
                            // its edge or diagonal and passes it to the same builder helper.
                            info.EdgeTop = builder.GetBorderInfo(cell.Borders[XL.XlBordersIndex.xlEdgeTop], "edgeTop");
                            break;

                        case "EDGEBOTTOM":
                            info.EdgeBottom = builder.GetBorderInfo(cell.Borders[XL.XlBordersIndex.xlEdgeBottom], "edgeBottom");
                            break;

                        case "EDGELEFT":
                            info.EdgeLeft = builder.GetBorderInfo(cell.Borders[XL.XlBordersIndex.xlEdgeLeft], "edgeLeft");
                            break;

                        case "EDGERIGHT":
                            info.EdgeRight = builder.GetBorderInfo(cell.Borders[XL.XlBordersIndex.xlEdgeRight], "edgeRight");
                            break;

                        case "DIAGONALUP":
                            info.DiagonalUp = builder.GetBorderInfo(cell.Borders[XL.XlBordersIndex.xlDiagonalUp], "diagonalUp");
                            break;

                        case "DIAGONALDOWN":
                            info.DiagonalDown = builder.GetBorderInfo(cell.Borders[XL.XlBordersIndex.xlDiagonalDown], "diagonalDown");
                            break;

                        case "VALIDATION":
                            info.Validation = builder.GetValidationInfo(cell.Validation, "validation");
                            break;

                        // Any name that matches no case, whether passed directly or pulled in
                        // through a group, is recorded as an error with its original spelling, and
                        // the loop moves on to the next property.
                        default:
                            var context = new RangeInfoErrorContext()
                            {
                                Property = propertyName
                            };

                            builder.AddError(context, "InvalidArgument", $"Property not supported: '{propertyName}'");
                            break;
                    }
                }

                // Added only after every requested property has been tried, so the result has one
                // element per selected cell, in the order Cells enumerates them.
                result.Add(info);
            }

            return result;
        }

        /// <summary>
        /// Get a combined set of properties/property groups to evaluate
        /// </summary>
        /// <param name="options">The RangeInfoOptions properties and propertyGroups provided in the call to GetRangeInfo</param>
        /// <returns>A set of property names and property groups which map to actual properties</returns>
        private static (HashSet<string>, HashSet<string>) GetPropertySet(RangeInfoOptions options)
        {
            // Case-insensitive, so "Text" and "text" collapse into one entry and are evaluated
            // once per cell.
            var propertiesToInclude = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            var propertyGroupsNotSupported = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

            // With no options, both sets are empty, so each cell returns only its Value and
            // Address.
            if (options == null)
            {
                return (propertiesToInclude, propertyGroupsNotSupported);
            }

            if (options.Properties != null && options.Properties.Length > 0)
            {
                foreach (string property in options.Properties)
                {
                    propertiesToInclude.Add(property);
                }
            }

            // With no groups, only the explicit properties are used and nothing is reported as
            // unsupported.
            if (options.PropertyGroups == null || options.PropertyGroups.Length == 0)
            {
                return (propertiesToInclude, propertyGroupsNotSupported);
            }

            // add the properties of each requested property group
            foreach (string propertyGroup in options.PropertyGroups)
            {
                // Upper-casing is only for the switch; an unsupported group is stored with the
                // caller's own spelling.
                var upperCasePropertyGroup = propertyGroup.ToUpper();
                switch (upperCasePropertyGroup)
                {
                    case "BORDER":
                        AddGroupToSet(propertiesToInclude, RangePropertyTypes.BORDER);
                        break;

                    case "FORMAT":
                        AddGroupToSet(propertiesToInclude, RangePropertyTypes.FORMAT);
                        break;

                    // ALL unions every list in GroupMap; a property that appears in several groups
                    // collapses to one set entry.
                    case "ALL":
                        // build full set of all properties by iterating the typed groups
                        var allGroupedProperties = RangeInfoPropertyGroups.GroupMap.Values;
                        foreach (var list in allGroupedProperties)
                        {
                            foreach (string item in list)
                            {
                                propertiesToInclude.Add(item);
                            }
                        }
                        break;
                    default:
                        // Unknown groups are not errors here; GetRangeInfo reports them on every
                        // cell it returns.
                        propertyGroupsNotSupported.Add(propertyGroup);
                        break;
                }
            }

            return (propertiesToInclude, propertyGroupsNotSupported);
        }

        /// <summary>
        /// Get all properties associated with a property group
        /// and add them to the set of properties. Since we use a HashSet,
        /// this function guarantees that we have a unique set of properties to search for
        /// </summary>
        /// <param name="propertiesSet">The propertySet we create from the passed in propertyGroup and properties</param>
        /// <param name="groupName">The property group passed in in RangeInfoOptions</param>
        private static void AddGroupToSet(HashSet<string> propertiesSet, RangePropertyTypes groupName)
        {
            // A group missing from GroupMap adds nothing and raises no error.
            if (RangeInfoPropertyGroups.GroupMap.TryGetValue(groupName, out var groupList))
            {
                foreach (string property in groupList)
                {
                    propertiesSet.Add(property);
                }
            }
        }


        /// <summary>
        /// Returns a list of FormulaAndWorksheetNameInfo, which consists of the formula Address, the Worksheet Name and the parsed formula(list of syntax tokens)
        /// For Example, if the Address was Sheet1!A1 and the formula was "=IFERROR(fsym("AAPL-US","P_PRICE"),"NULL STRING")", the result would be greater than 1 token:
        /// [IFERROR, fsym, "AAPL-US", "P_PRICE", "NULL STRING"]
        /// </summary>
        /// <param name="address"></param>
        /// <param name="parsingLevel"></param>
        /// <returns></returns>
        public List<ParsedFormula> ParseFormulas(RangeReferenceAddress address, ParsingLevel parsingLevel = ParsingLevel.StringOnly)
        {
            var formulaInfoList = new List<ParsedFormula>();

            // Only cells that hold a formula are kept, so cells with plain values are skipped
            // entirely.
            var cells = GetRangeFromReferenceAddress(address).Cells.Cast<XL.Range>().Where(r => r.SafeHasFormula()).ToList();
            foreach (var cell in cells)
            {
                var formulaInfo = new ParsedFormula()
                {
                    Formula = cell.SafeGetFormula(),
                    Address = cell.SafeGetAddress(),
                };

                // A cell whose parsing throws is logged and left out, so the list can be shorter
                // than the number of formula cells.
                try
                {
                    formulaInfo.FormulaTokens = ParseCellFormula(cell, parsingLevel);
                    formulaInfoList.Add(formulaInfo);
                }
                catch (Exception ex)
                {
                    Log.Error($"Failed to parse formula in cell {formulaInfo.Address}: {ex.Message}");
                }
            }

            return formulaInfoList;
        }

        /// <summary>
        /// Tokenizes one cell's formula. At levels other than StringOnly, it also reads the text of
        /// every range the formula refers to through GetRangeInfo.
        /// </summary>
        internal List<ExcelFormulaRangeToken> ParseCellFormula(XL.Range cell, ParsingLevel parsingLevel)
        {
            try
            {
                // A multi-cell range is rejected here, and the outer catch re-throws it wrapped in
                // an InvalidOperationException.
                if (cell.Count != 1)
                {
                    throw new ArgumentException($"Passed in Range {cell.Address[ReferenceStyle: XL.XlReferenceStyle.xlA1]} is not a single cell");
                }

                // A cell without a formula yields an empty token list rather than an error.
                if (!cell.SafeHasFormula())
                {
                    return new List<ExcelFormulaRangeToken>();
                }

                // The formula is read as a string, and each token from ExcelFormula is wrapped so
                // that cell values can be attached to it later.
                var cellFormulaTokens = new ExcelFormula(cell.Formula as string)
                                                .Select(t => new ExcelFormulaRangeToken(t)).ToList();
                // At StringOnly, the tokens are returned without any workbook lookups.
                if (parsingLevel == ParsingLevel.StringOnly)
                {
                    return cellFormulaTokens;
                }

                // Only "text" is requested and IncludeEmptyCells is left unset, so each referenced
                // non-empty cell yields its Value, Address and Text; for a token A1:A3 with only
                // A2 filled, CellValues holds one element.
                RangeInfoOptions cellValuesOptions = new RangeInfoOptions
                {
                    Properties = new[] { "text" }
                };

                foreach (var token in cellFormulaTokens)
                {
                    // we attempt to get the values for the range from the token provided it is 
                    // a range. We still return the list of tokens in the event that range could
                    // not be found. The calling process can determine what to error out 
                    if (token.Subtype == ExcelFormulaTokenSubtype.Range)
                    {
                        try
                        {
                            // The token text may be unqualified, such as "B2", with no sheet or
                            // workbook part.
                            RangeReferenceAddress cellRef = new RangeReferenceAddress(token.Value);
                            // Unqualified references resolve against the formula's own location:
                            // "B2" in a formula on Sheet1 of Book1 is looked up as Sheet1 in
                            // Book1.
                            if (String.IsNullOrEmpty(cellRef.WorksheetName))
                            {
                                cellRef.WorksheetName = cell.Worksheet.Name;
                            }
                            if (String.IsNullOrEmpty(cellRef.WorkbookName))
                            {
                                cellRef.WorkbookName = cell.Worksheet.Parent.Name;
                            }
                            // This re-enters GetRangeInfo, which runs its busy check again for
                            // each range token.
                            token.CellValues = GetRangeInfo(cellRef, cellValuesOptions);
                        }
                        catch (Exception ex)
                        {
                            // We don't want to fail the whole process for one bad range like XYZ123.
                            // The system caller can check for missing comp values and handle appropriately.
                            OfficeLogger.Error($"Failed to get value from range {token.Value}", ex);
                        }
                    }
                }

                return cellFormulaTokens;
            }
            catch (Exception ex)
            {
                // Every failure in this method, including the single-cell check, reaches the
                // caller as an InvalidOperationException with the original exception as its inner
                // exception; ParseFormulas catches it and logs it.
                throw new InvalidOperationException($"Failed to parse formula: {ex.Message}", ex);
            }
        }
    }
}
