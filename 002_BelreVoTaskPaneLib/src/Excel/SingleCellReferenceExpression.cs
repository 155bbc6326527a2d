/*
 * Holds a text that is either plain text or "=" plus a reference to one Excel cell, optionally
 * followed by suffix text. `SetExpression` splits the input, and the private `ReferencePart`
 * setter resolves the range and derives the `$` anchors and any defined name. The getters rebuild
 * the pieces: `Expression` as a formula, `EscapedExpression` for splicing into a quoted string,
 * `ReferenceValue` as the cell's current value plus suffix, and `Key` as the full absolute
 * address. `ToggleForm` cycles the anchors that the address getters use. `IsName`,
 * `WorkbookExists` and `NameExists` answer lookups by catching the COM errors Excel raises for
 * missing items.
 */
using System;
using System.Text.RegularExpressions;

namespace BelreVo.TaskPane.Lib.Excel
{
	public partial class SingleCellReferenceExpression : IReferenceExpression, ICloneable
	{
		/// <summary>
		/// Null when there is no reference or the last resolution failed. Every getter guards
		/// against that, except `IsValid`, which catches it.
		/// </summary>
		private Microsoft.Office.Interop.Excel.Range _range;

		public bool IsReference
		{
			get; set;
		}

		public string ReferenceValue
		{
			get 
			{
				try
				{
					if (!IsReference || _range == null)
					{
						// Without a live range, only the suffix is returned.
						return Suffix;
					}
					// `Value2` is the cell's raw value. For example, 12 with suffix " kg" gives
					// "12 kg".
					return Convert.ToString(_range.Value2) + Suffix;
				}
				catch (Exception exception)
				{
					TPLogger.Warn("Failed to get cell reference value", exception);
				}
				// Any COM failure is logged and yields an empty string, not even the suffix.
				return "";
			}
		}

        public string EscapedExpression
		{
			get
			{
                if (IsReference)
                {
		            // Closes a surrounding string literal, concatenates the reference, and reopens
		            // it. For example, reference `$A$1` with suffix "x" gives `"&$A$1&"x`.
		            return "\"&" + ReferencePart + "&\"" + Suffix;
                }
                return Suffix;
            }
		}

		public string Expression
		{
			get
			{
				if (IsReference)
				{
					var referencePart = ReferencePart;
					// An unresolved reference drops the "=" and returns only the suffix.
					if (!string.IsNullOrEmpty(referencePart))
						return "=" + referencePart + Suffix;
				}
				return Suffix;
			}
		}

		public bool IsValid
		{
			[System.Diagnostics.DebuggerStepThrough]
			get
			{
				try
				{
					// Touching a property of a released range throws, and a null range throws too;
					// both count as invalid.
					var application = _range.Application;
					return true;
				}
				catch (Exception) { }

				return false;
			}
		}

		/// <summary>
		/// The cell as the formula names it: its name, else its address with the anchors, qualified
		/// by workbook and sheet only where they are not the active ones.
		/// </summary>
		public string ReferencePart
		{
            get
            {
                // An empty result also makes `Expression` fall back to the suffix alone.
                if (_range == null)
                    return "";
                // A defined name takes priority over the address.
                if (!string.IsNullOrEmpty(Name))
                    return Name;
                var worksheet = (Microsoft.Office.Interop.Excel.Worksheet)_range.Worksheet;
                var application = _range.Application;
                bool sameWorkbook = application.ActiveWorkbook != null && application.ActiveWorkbook.Name == ((Microsoft.Office.Interop.Excel.Workbook)worksheet.Parent).Name;
                bool sameSheet = sameWorkbook && ((Microsoft.Office.Interop.Excel.Worksheet)application.ActiveSheet)?.Name == worksheet.Name;
                // Takes the external address with the current anchors and trims it. For example, a
                // cell on Sheet2 of the active workbook while Sheet1 is active gives "Sheet2!$A$1"
                // rather than the workbook-qualified form.
                return TrimAddress(_range.get_Address(RowAnchor, ColumnAnchor, Microsoft.Office.Interop.Excel.XlReferenceStyle.xlA1, true), sameWorkbook, sameSheet);
            }
            // Every path resets the anchors and Name before deriving them again.
            private set
            {
                // Clearing resets the range, anchors and name, but leaves `IsReference` to the
                // caller.
                if (string.IsNullOrEmpty(value))
                {
                    _range = null;
                    RowAnchor = false;
                    ColumnAnchor = false;
                    Name = "";
                }
                else
                {
                    try
                    {
                        _range = Globals.ExcelApplication.GetRange(value);
                        RowAnchor = false;
                        ColumnAnchor = false;

                        // Group 2 is a `$` before the column letters and group 3 is a `$` before
                        // the row digits. For example, "Sheet1!A$5" gives `RowAnchor` true and
                        // `ColumnAnchor` false. Only the first match counts, and names without an
                        // address leave both false.
                        var regex = new Regex(@"([^!]+!)?(\$)?[A-Z]+(\$)?[0-9]+", RegexOptions.IgnoreCase);
                        var matches = regex.Matches(value);
                        if (matches.Count > 0)
                        {
                            var match = matches[0];
                            if (match.Groups.Count == 4)
                            {
                                if (match.Groups[3].Value == "$")
                                {
                                    RowAnchor = true;
                                }
                                if (match.Groups[2].Value == "$")
                                {
                                    ColumnAnchor = true;
                                }
                            }
                        }

                        // For a defined name, only the part after the last "!" is kept, so
                        // qualified and bare names display the same way.
                        if (IsName(value))
                        {
                            var indexLastSheetDelimiter = value.LastIndexOf('!');
                            if (indexLastSheetDelimiter >= 0)
                            {
                                Name = value.Substring(indexLastSheetDelimiter + 1, value.Length - indexLastSheetDelimiter - 1);
                            }
                            else
                            {
                                Name = value;
                            }
                        }
                        else
                        {
                            Name = "";
                        }
                    }
                    catch (Exception exception)
                    {
                        // Resets everything, including `IsReference`. `SetExpression` sets
                        // `IsReference` to true before calling this, so a failure here still wins.
                        TPLogger.Warn("Unable to set cell referencence to " + value, exception);
                        _range = null;
                        RowAnchor = false;
                        ColumnAnchor = false;
                        IsReference = false;
                        Name = "";
                    }
                }
            }	    
        }

		/// <summary>
		/// The cell's full address (workbook and sheet) and the text after it.
		/// </summary>
		public string Key
		{
			get
			{
				// Always absolute and workbook-qualified, whatever the anchors, so it identifies
				// the cell independent of how it is displayed.
				return (_range == null ? "" : _range.get_Address(true, true, Microsoft.Office.Interop.Excel.XlReferenceStyle.xlA1, true)) + Suffix;
			}
		}

		public string ReferenceOutput
		{
			get
			{
				return ReferencePart;
			}
		}

		static string TrimAddress(string address, bool stripWorkbook, bool stripWorksheet)
		{
			// Same workbook and sheet: the text after the last "!" is kept, so
			// "[Book1.xlsx]Sheet1!$A$1" becomes "$A$1".
			if (stripWorkbook && stripWorksheet)
			{
				string[] parts = address.Split('!');
				if (parts.Length >= 2)
				{
					address = parts[parts.Length - 1];
				}
			}
			else if (stripWorkbook && !stripWorksheet)
			{
				// Same workbook only: the text after "]" is kept, and a leading quote is restored
				// when the original started with one. For example, "'[Book 1.xlsx]My Sheet'!$A$1"
				// becomes "'My Sheet'!$A$1".
				string[] parts = address.Split(']');
				if (parts.Length == 2)
				{
					address = parts[1];
					if (parts[0].Length > 0 && parts[0][0] == '\'')
						address = "'" + address;
				}
			}
			// When the workbook differs, the address is returned untrimmed.
			return address;
		}

		public string Display
		{
			get
			{
				return ReferencePart;
			}
		}

		public string ToolTip
		{
			get
			{
				return Key;
			} 
		}

		private bool RowAnchor { get; set; }
		private bool ColumnAnchor { get; set; }
		private string Suffix { get; set; }
	    private string Name { get; set; }

        public SingleCellReferenceExpression()
        {
            _range = null;
            RowAnchor = false;
            ColumnAnchor = false;
            Name = "";
            Suffix = "";
        }

        public void SetExpression(string s)
        {
	        // Reset first, so empty input leaves `IsReference` false and keeps the previous range
	        // and suffix.
	        IsReference = false;
			if (string.IsNullOrEmpty(s))
			{
				return;
			}
			// A lone "=" fails the length check and becomes plain suffix text.
			if (s[0] == '=' && s.Length > 1)
			{
				s = s.Remove(0, 1);
				var sheetDelimiterIndex = s.LastIndexOf('!');
				string finalSheetName = string.Empty;
				if (sheetDelimiterIndex != -1)
				{
					// The sheet prefix keeps its "!", so "=Sheet1!$B$2" passes "Sheet1!" here and
					// "$B$2" to the splitter.
					finalSheetName = s.Substring(0, sheetDelimiterIndex + 1);
					s = s.Substring(sheetDelimiterIndex + 1);
				}
				var referenceString = "";
				var suffix = "";
				ReferenceSplitter.ParseReferenceAndSuffix(s, ref referenceString, ref suffix);
				
				IsReference = true;
				ReferencePart = finalSheetName + referenceString;
                Suffix = suffix;
			}
			else
			{
				ReferencePart = "";
		        Suffix = s;
			}
        }

        public void ToggleForm()
        {
	        // Cycles through `$A$1`, then `A$1`, then `$A1`, then `A1`, and back to `$A$1`.
	        if (!RowAnchor && !ColumnAnchor)
	        {
		        RowAnchor = true;
		        ColumnAnchor = true;
	        }
	        else if (RowAnchor && ColumnAnchor)
	        {
		        RowAnchor = true;
		        ColumnAnchor = false;
	        }
	        else if (RowAnchor && !ColumnAnchor)
	        {
		        RowAnchor = false;
		        ColumnAnchor = true;
	        }
	        else
	        {
		        RowAnchor = false;
		        ColumnAnchor = false;
			}
        }

		/// <summary>
		/// Plain text without "=" is rejected here even though `SetExpression` would accept it as a
		/// suffix.
		/// </summary>
		public bool IsPotentialExpressionValid(string s)
		{
			if (string.IsNullOrEmpty(s))
			{
				return true;
			}
			if (s[0] == '=' && s.Length > 1)
			{
				return true;
			}
			return false;
		}

        public bool IsReferenceValidCrossDocuments
        {
            get
            {
                return true;
            }
        }

	    private static bool IsName(string name)
	    {
		    try
		    {
			    Microsoft.Office.Interop.Excel.Application excelApplication = Globals.OfficeApp as Microsoft.Office.Interop.Excel.Application;
			    if (excelApplication != null)
			    {
				    Microsoft.Office.Interop.Excel.Workbook workbook = excelApplication.ActiveWorkbook;
				    string myName = name;
					// The text before the last "!" is tried as a workbook, with quotes stripped.
					// If no open workbook has that name, the whole string is looked up in the
					// active workbook.
					int lastBangIndex = name.LastIndexOf('!');
					if (lastBangIndex >= 0)
					{
						string potentialWorkbookName = name.Substring(0, lastBangIndex);
						if (potentialWorkbookName.StartsWith("'") && potentialWorkbookName.EndsWith("'"))
						{
							potentialWorkbookName = potentialWorkbookName.Substring(1, potentialWorkbookName.Length - 2);
						}
						if (WorkbookExists(excelApplication,potentialWorkbookName))
						{
							workbook = excelApplication.Workbooks[potentialWorkbookName];
							myName = name.Substring(lastBangIndex + 1, name.Length - lastBangIndex - 1);
						}
					}
				    return NameExists(workbook, myName);
			    }
		    }
		    catch (Exception) { }

		    return false;
	    }
		[System.Diagnostics.DebuggerStepThrough]
		private static bool WorkbookExists(Microsoft.Office.Interop.Excel.Application application, string name)
		{
			try
			{
				// Indexing a missing workbook throws, which is the "not found" signal.
				var wb = application.Workbooks[name];
				return true;
			}
			catch (Exception) { }

			return false;
		}

		[System.Diagnostics.DebuggerStepThrough]
		private static bool NameExists(Microsoft.Office.Interop.Excel.Workbook workbook, string name)
		{
			try
			{
				// `Names.Item` throws for an unknown name.
				workbook.Names.Item(name, Type.Missing, Type.Missing);
				return true;
			}
			catch (Exception) { }

			return false;
		}

		public object Clone()
		{
			var newReference = new SingleCellReferenceExpression
			{
				RowAnchor = RowAnchor,
				ColumnAnchor = ColumnAnchor,
				Name = Name,
				Suffix = Suffix
			}; 
			// Reparsing the rebuilt formula resolves a range of the clone's own and re-derives its
			// anchors and name from the text.
			newReference.SetExpression(Expression);
			return newReference;
		}
	}
}
