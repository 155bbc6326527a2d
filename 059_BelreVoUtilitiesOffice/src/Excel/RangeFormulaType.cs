/*
 * Pairs a cell formula value with the Range property it was read from, so it can be written back
 * to that same property. Formula2OtherwiseFormula tries Formula2 first and falls back to Formula
 * when that read fails. RetrieveRangeFormula and AssignRangeFormula switch on FormulaProperty to
 * pick the property, using dynamic late binding for the Formula2 variants. The + operators
 * concatenate text onto the value while keeping Property.
 */
using System;
using Microsoft.Office.Interop.Excel;
using BelreVo.Interop.DMNative;

namespace BelreVo.Utilities.Office.Excel
{
    public class RangeFormula
    {
        /// <summary>
        /// Kept as object so whatever Excel returns is passed back to Excel unchanged.
        /// </summary>
        public object Value { get; set; }
        public FormulaProperty Property { get; set; }

        public RangeFormula()
        {

        }

        public RangeFormula(object formulaValue, FormulaProperty formulaProperty)
        {
            Value = formulaValue;
            Property = formulaProperty;
        }

        /// <summary>
        /// For example, "=" + RangeFormula("SUM(A1:A2)", Formula2) gives "=SUM(A1:A2)" with
        /// Property Formula2. A null Value adds nothing, because ?. yields null and string
        /// concatenation treats null as empty; a null rhs throws NullReferenceException.
        /// </summary>
        public static RangeFormula operator +(string lhs, RangeFormula rhs)
        {
            return new RangeFormula( lhs + rhs.Value?.ToString(), rhs.Property );
        }

        public static RangeFormula operator +(RangeFormula lhs, string rhs)
        {
            return new RangeFormula(lhs.Value?.ToString() + rhs, lhs.Property );
        }

        /// <summary>
        /// A null formula throws NullReferenceException here, because ToString is called on it.
        /// </summary>
        public static implicit operator string(RangeFormula formula)
        {
           return formula.ToString();
        }

        public override string ToString()
        {
            // string.Format renders a null Value as an empty string.
            return string.Format("{0}", Value);
        }
    }

    public static class RangeFormulaTypeExtensions
    {
        public static RangeFormula Formula2OtherwiseFormula(this Range range)
        {
            if (range == null)
            {
                throw new ArgumentNullException(nameof(range));
            }

            RangeFormula rangeFormula;

            // Any failure to read Formula2 falls back to Formula. A failure reading Formula is not
            // caught and reaches the caller.
            if (!range.TryRetrieveRangeFormula(FormulaProperty.Formula2, out rangeFormula))
            {
                return range.RetrieveRangeFormula(FormulaProperty.Formula);
            }

            return rangeFormula;
        }

        public static RangeFormula RetrieveRangeFormula(this Range range, FormulaProperty formulaProperty)
        {
            if (range == null)
            {
                throw new ArgumentNullException(nameof(range));
            }

            // The Formula2 properties are resolved through dynamic at run time, so a range that
            // lacks them throws only when the property is used.
            dynamic af = range;

            switch (formulaProperty)
            {
                case FormulaProperty.Formula2:
                    return new RangeFormula(af.Formula2, FormulaProperty.Formula2);
                case FormulaProperty.Formula2R1C1:
                    return new RangeFormula(af.Formula2R1C1, FormulaProperty.Formula2R1C1);
                case FormulaProperty.Formula:
                    return new RangeFormula(range.Formula, FormulaProperty.Formula);
                case FormulaProperty.FormulaR1C1:
                    return new RangeFormula(range.FormulaR1C1, FormulaProperty.FormulaR1C1);
                default:
                    // Reached for any FormulaProperty value outside the four handled cases.
                    throw new InvalidOperationException(string.Format("Cannot get unknown formula property type of {0}", formulaProperty));
            }
        }

        public static bool TryRetrieveRangeFormula(this Range range, FormulaProperty formulaProperty, out RangeFormula formula)
        {
            // formula stays null whenever false is returned.
            formula = null;
            // Every exception is swallowed, including ArgumentNullException for a null range, so
            // callers see only false.
            try
            {
                formula = range.RetrieveRangeFormula(formulaProperty);
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        public static void AssignRangeFormula(this Range range, RangeFormula formula)
        {
            if (range == null)
            {
                throw new ArgumentNullException(nameof(range));
            }

            if (formula == null)
            {
                throw new ArgumentNullException(nameof(formula));
            }

            dynamic af = range;

            // Writes to the property recorded in formula.Property, so a value read by
            // RetrieveRangeFormula goes back to the same property it came from.
            switch (formula.Property)
            {
                case FormulaProperty.Formula2:
                    af.Formula2 = formula.Value;
                    break;
                case FormulaProperty.Formula2R1C1:
                    af.Formula2R1C1 = formula.Value;
                    break;
                case FormulaProperty.Formula:
                    range.Formula = formula.Value;
                    break;
                case FormulaProperty.FormulaR1C1:
                    range.FormulaR1C1 = formula.Value;
                    break;
                default:
                    // An unhandled FormulaProperty value throws before anything is written to the
                    // range.
                    throw new InvalidOperationException(string.Format("Cannot set unknown formula property type of {0}", formula.Property));
            }
        }
    }
}
