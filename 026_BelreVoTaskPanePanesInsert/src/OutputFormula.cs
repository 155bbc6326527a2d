using System;
using System.Linq;
using BelreVo.TaskPane.Lib;

namespace BelreVo.TaskPane.Panes.Insert
{
    /// <summary>
    /// Compilation of the formula information used for Excel.
    /// </summary>
    public class OutputFormula
    {
        #region Enumerations
        
        public enum OutputType
        {
            EqualsFds,
            CaretEquals,
            Screening,
            ActiveField
        };

        public enum NaValueType
        {
            Default,
            Blank,
            Nothing,        
            Zero,
            Custom        
        };

        public enum OrientationType
        {
            Horizontal,
            Vertical,
            // An active field's names: a row of values runs across, a column down.
            Row = Horizontal,
            Column = Vertical
        };

        #endregion

        #region Data Members

        private ReferenceableArgument _identifierArgument;

        #endregion

        #region Conversion

        /// <summary>
        /// Nothing has no settings counterpart here and falls into the default branch, which
        /// throws.
        /// </summary>
        public static NaValueType ConvertFromSettingsEnumToOutputFormulaEnum(DataNAType dataNA)
        {
            switch (dataNA)
            {
                case DataNAType.NA:
                    return NaValueType.Default;
                case DataNAType.BlankCell:
                    return NaValueType.Blank;
                case DataNAType.Zero:
                    return NaValueType.Zero;
                case DataNAType.Custom:
                    return NaValueType.Custom;
                default:
                    throw new ArgumentOutOfRangeException("dataNA");
            }
        }

        public static DataNAType ConvertFromOutputFormulaEnumToSettingsEnum(NaValueType outputFormulaNA)
        {
            switch (outputFormulaNA)
            {
                case NaValueType.Default:
                    return DataNAType.NA;
                case NaValueType.Blank:
                    return DataNAType.BlankCell;
                // Nothing is stored in settings as Zero, so a round trip through settings turns
                // Nothing into Zero.
                case NaValueType.Nothing:
                case NaValueType.Zero:
                    return DataNAType.Zero;
                case NaValueType.Custom:
                    return DataNAType.Custom;
                default:
                    throw new ArgumentOutOfRangeException("outputFormulaNA");
            }
        }

        #endregion

        #region Constructor

        protected OutputFormula()
        {
        }

        #endregion

        #region Methods

        /// <summary>
        /// Also clears Identifier, which switches the identifier argument to Text type.
        /// </summary>
        protected void Invalidate(string reason)
        {
            IsValid = false;
            Identifier = "";
            Error = reason;
        }

        #endregion

        #region Public Properties

        /// <summary>
        /// Indicates if the formula results are valid.
        /// </summary>
        public bool IsValid
        {
            get;
            protected set;
        }

        /// <summary>
        /// Formula output type
        /// </summary>
        public OutputType Output
        {
            get;
            set;
        }

        /// <summary>
        /// How N/A values should be treated.
        /// </summary>
        public NaValueType NaValue
        {
            get;
            set;
        }

        /// <summary>
        /// When NaValue is Custom, the custom output string.
        /// </summary>
        public string NaCustomString
        {
            get;
            set;
        }
        
        /// <summary>
        /// Identifier text.
        /// </summary>
        public string Identifier
        {
            get
            {
                // The getter creates an empty IdentifierArgument on first use, so it never
                // dereferences null; Value itself can still be null.
                return IdentifierArgument.Value;
            }
            set
            {
                // Assigning text always resets the argument to Text, dropping any reference type
                // it had.
                IdentifierArgument.Type = ReferenceableArgument.ArgumentType.Text;
                IdentifierArgument.Value = value;
            }
        }
        
        /// <summary>
        /// FQL text.
        /// </summary>
        public string Fql
        {
            get;
            set;
        }

        /// <summary>
        /// FQL text as typed in the sidebar
        /// </summary>
        public string RawFql
        {
            get;
            set;
        }

        /// <summary>
        /// Output orientation type.
        /// </summary>
        public OrientationType Orientation
        {
            get;
            set;
        }

        /// <summary>
        /// Excel format string.  Can be empty or null.
        /// </summary>
        public string FormatString
        {
            get;
            set;
        }

        public ReferenceableArgument IdentifierArgument
        {
            get 
            { 
                // Created lazily, so IdentifierArgument is never null when read, even after null
                // is assigned.
                if (_identifierArgument == null)
                {
                    _identifierArgument = new ReferenceableArgument();
                }
                return _identifierArgument; 
            }
            set 
            {
                _identifierArgument = value; 
            }
        }

        /// <summary>
        /// Error message upon validity failure
        /// </summary>
        public string Error
        {
            get;
            protected set;
        }
 
        /// <summary>
        /// User entered text after the BelreVo formula
        /// ex. FQL(.....,"XYZ")&GG
        /// </summary>
        public string TextAfterFormula
        {
            get;
            set;
        }

        #endregion

        #region Public Static Methods

        public static bool IsValidFdsCode(string input)
        {
            return ExcelOutputFormula.GetFdsCodeInfo(input).Valid;
        }

        /// <summary>
        /// Any character other than C, B, N or Z, in any case, maps to Default.
        /// </summary>
        public static NaValueType FdsNaValue(char naIndicator)
        {
            switch (naIndicator)
            {
                case 'C':
                    return NaValueType.Custom;
                case 'B':
                    return NaValueType.Blank;
                case 'N':
                    return NaValueType.Nothing;
                case 'Z':
                    return NaValueType.Zero;
                default:
                    return NaValueType.Default;
            }
        }

        /// <summary>
        /// Replaces all the spaces between function name and the open bracket
        /// outside quotes by empty space. These cases are invalid and mess with
        /// the logic when we try and highlight.
        /// </summary>
        /// <param name="fql">formula in the pane</param>
        public static string RemoveSpacesBetweenFunctionAndArguments(string fql)
        {
            try
            {
                // Flag to track whether a word begins.
                bool startReading = false;
                // The quote that opened the literal being read, or '\0' outside quotes.
                char quote = '\0';

                // The string shrinks in place, so the loop bound is reread on every pass.
                for (int index = 0; index < fql.Length; index++)
                {
                    if (quote != '\0')
                    {
                        // Inside a literal nothing is removed; only its own quote closes it.
                        if (fql[index] == quote)
                        {
                            quote = '\0';
                        }
                    }
                    else if (fql[index] == '"' || fql[index] == '\'')
                    {
                        quote = fql[index];
                        startReading = false;
                    }
                    // Check if this is a valid character.
                    else if ((fql[index] >= '0' && fql[index] <= '9') || // Numbers
                        (fql[index] >= 'A' && fql[index] <= 'Z') || // Uppercase
                        (fql[index] >= 'a' && fql[index] <= 'z') || // Lowercase
                        (fql[index] == '_')) // Underscore
                    {
                        // Mark the start of the word.
                        startReading = true;
                    }
                    else if (char.IsWhiteSpace(fql[index]) && startReading)
                    {
                        // String may end here. Continue to the next character.
                        // if there is a bracket delete this space.
                        bool deleteSpace = false;
                        // Looks past any further whitespace; the space is deleted only if the next
                        // non-space character is '('. Example: "AVG  (x)" becomes "AVG(x)".
                        for (int index2 = index + 1; index2 < fql.Length; index2++)
                        {
                            if (char.IsWhiteSpace(fql[index2]))
                            {
                                continue;
                            }
                            else if (fql[index2] == '(')
                            {
                                deleteSpace = true;
                                break;
                            }

                            break;
                        }
                        if (deleteSpace)
                        {
                            fql = fql.Remove(index, 1);
                            // Index steps back so the character that moved into this slot is
                            // examined next. This lets a run of spaces be removed one by one.
                            index--;
                        }
                    }
                    else
                    {
                        // String might not end here. Start reading again.
                        startReading = false;
                    }
                }

                return fql;
            }
            catch (System.Exception ex)
            {
                // On failure, including null input, the error is logged and the partly processed
                // string is returned.
                TPLogger.Error("Failed to remove spaces from formula " + fql, ex);
                return fql;
            }
        }

        #endregion
    }
}
