using System;

namespace BelreVo.TaskPane.Panes.Insert
{
    /// <summary>
    /// Indicates a single Referenceable argument.
    /// </summary>
    public class ReferenceableArgument 
    {
        #region Public Properties

        /// <summary>
        /// Description.
        /// </summary>
        public string Value
        {
            get;
            set;
        }

        /// <summary>
        /// Indicates the modified value if the argument is referenced.  In this case, the formula has a cell reference
        /// instead of textual values.
        /// </summary>
        public string ProcessedValue
        {
            get;
            set;
        }

        /// <summary>
        /// Returns the correct value for the UI field to display (either modified or normal)
        /// </summary>
        public string UIValue
        {
            // The processed value wins whenever it is set, even if it is empty.
            get { return ProcessedValue ?? Value; }
        }

        /// <summary>
        /// Returns the value of this object for UI display.
        /// </summary>
        /// <returns>Indicated value.</returns>
        public override string ToString()
        {
            return Value;
        }

        /// <summary>
        /// The cell reference or formula.  Only valid when ReferenceableArgumentType is Reference or Formula.
        /// </summary>
        public string Reference
        {
            get;
            set;
        }

        /// <summary>
        /// When referenced, the replaced argument value.  For example, if value is A4 and reference is B2, referenceValue is
        /// ='B2'.
        /// </summary>
        public string ReferenceValue
        {
            get;
            set;
        }

        /// <summary>
        /// When referenced, the mixed value with text and reference concatenated.  For example argument is "USD[A4]",
        /// MixedReference is USD='[A2!$A2]' where A2 is the cell referenced.
        /// </summary>
        public string MixedReference
        {
            get;
            set;
        }

        /// <summary>
        /// Reference type.
        /// </summary>
        public ArgumentType Type
        {
            get;
            set;
        }

        /// <summary>
        /// Full argument expression.  All quoting , cell referencing, etc is already handled.  
        /// </summary>
        public string FullArgumentExpression
        {
            get
            {
                switch (this.Type)
                {
                    // A Formula type returns the formula held in Reference.
                    case ArgumentType.Formula:
                        {
                            return this.Reference;
                        }
                    case ArgumentType.Text:
                        {   
                            return this.Value;
                        }
                    case ArgumentType.TextWithReference:
                        {
                            // Without a mixed reference, this falls back to the plain Value.
                            if (MixedReference != null)
                            {
                                return MixedReference;
                            }
                            else
                            {
                                return Value;
                            }
                        }
                    case ArgumentType.Reference:
                        {
                            // With no text to substitute, the expression is just the reference as
                            // a formula, e.g. Reference B2 gives "=B2".
                            if (string.IsNullOrEmpty(ReferenceValue))
                            {
                                return ("=" + Reference);
                            }

                            // Only the first occurrence of ReferenceValue inside Value is replaced
                            // by "=" plus Reference.
                            return Lib.SidebarUtilities.ReplaceFirstOccurrence(Value, ReferenceValue,
                                 ("=" + Reference));                            
                        }
                    default:
                        {
                            throw new System.ArgumentOutOfRangeException("Type", Type, "Unrecognized ReferenceableArgumentType");
                        }
                }
            }
        }

        #endregion

        #region Public Enumerations

        public enum ArgumentType
        {
            Text,
            Reference,
            TextWithReference,
            Formula,
            // FormulaInstanceSetup's name of a plain text argument, as the parsed formula gives it.
            Value = Text,
        }

        #endregion
    }
}
