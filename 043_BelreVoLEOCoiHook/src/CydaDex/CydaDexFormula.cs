namespace BelreVo.LEO.CoiHook.CydaDex
{
using System;
using BelreVo.Interop.CoiDirector;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.Excel;
using Microsoft.Office.Interop.Excel;

using Range = Microsoft.Office.Interop.Excel.Range;

/// <summary>
/// The CydaDex Formula handling for the LEO Add-In.
/// </summary>
public class CydaDexFormula
{
    /// <summary>
    /// This runs the range-only constructor first, so FormulaCell, Utilities and Address are set
    /// before LoadFromCoiEvent and FormulaDescription read them.
    /// </summary>
    public CydaDexFormula(Range formulaCell, ICoiEvent udfEvent, IRangeGetter utilities = null)
        : this(formulaCell, utilities)
    {
        if (udfEvent is null)
        {
            throw new ArgumentNullException(nameof(udfEvent));
        }

        this.LoadFromCoiEvent(udfEvent);
        Log.Info(this.FormulaDescription());
    }

    public CydaDexFormula(Range formulaCell, IRangeGetter utilities = null)
    {
        this.FormulaCell = formulaCell ?? throw new ArgumentNullException(nameof(formulaCell));
        this.Utilities = utilities ?? new RangeGetter();
        this.Address = formulaCell.SafeGetAddress(true);
    }

    public IRangeGetter Utilities { get; set; }

    /// <summary>
    ///     Gets location of formula as a range, not including workbook name
    /// </summary>
    public Range FormulaCell { get; private set; }

    /// <summary>
    ///     Gets address of formula
    /// </summary>
    public string Address { get; }

    public string Tag { get; set; }

    /// <summary>
    ///     <see cref="DynamicInput" /> object of one axis -
    ///     If type is range: The range of cells where identifiers are input as 2D array. "=CYDADEX($C$3:$E$10,"",0,B12)"
    ///     If type is set: RF set name. "=CYDADEX("RF("aapl-ibm")","",0","B12")"
    /// </summary>
    public DynamicInput Identifiers { get; set; }

    /// <summary>
    ///     <see cref="DynamicInput" /> object of 2nd axis -
    ///     If type is range: The range of cells where data items are input as 1D array, only accepts cell references to a
    ///     single row or column. "=CYDADEX("NSCH_US",A5:E5,0",$B$12)"
    ///     If type is set: RF set name. "=CYDADEX("NSCH_US","RF("ALVATEC_BALANCE_SHEET_ITEM_MNEMONICS")",0",B12)"
    /// </summary>
    public DynamicInput DataItems { get; set; }

    /// <summary>
    ///     <see cref="DynamicInput" /> object of up to 2 axis in this table (one dimensional or
    ///     two dimensional)
    ///     If type is range: Cell ranges can be 1D table, 2D table, or a 2D table with a default values for the multi-range
    ///     options.
    ///     e.g. "="CYDADEX((IBM", "AMAZON", "GOOG"),"", 0, "('FF_ACC_CHG",("TOT_LIAB_POST_2007"))", ("Scale" , "RoundTo", 1,
    ///     2"))"
    ///     If type is set, this behaves the exact same was as idnetifiers or data items but would be headers for the range
    ///     below in most cases.
    /// </summary>
    public string KeyValueOptionsString { get; protected set; }

    public bool HasUserSpecifiedKeyValueOptions => this.KeyValueOptionsString != null;

    /// <summary>
    ///     Anchor cell location of the output array
    /// </summary>
    public Range OutputAnchor { get; protected set; }

    /// <summary>
    /// This determine whether the OUTPUT_ANCHOR is specified
    /// </summary>
    public bool HasOutputAnchor => this.OutputAnchor != null;

    /// <summary>
    /// Gets the formula type based on the derived type - these were most easy for now to represent with properties
    /// </summary>
    public virtual TableFormulaType Type => TableFormulaType.CydaDex;

    /// <summary>
    /// An auditable CYDADEX is counted as a table formula alongside CydaDex.
    /// </summary>
    public bool IsACydaDex => this.Type == TableFormulaType.CydaDex || this.Type == TableFormulaType.AuditableCydaDex;

    /// <summary>
    /// Gets the formula name string based on the derived type - these were most easy for now to represent with an enum "Type"
    /// </summary>
    public string Name => this.Type.ToString().ToUpper();

    /// <summary>
    /// Factory method for creating a formula from an event handler.
    /// </summary>
    /// <param name="formulaCell">The cell where the formula lives.</param>
    /// <param name="udfEvent">The UDF event handler object.</param>
    /// <returns>A &lt;see cref="CydaDexFormula"/&gt; or one of its derived types based on formula name.</returns>
    /// <exception cref="Exception">Thrown if the formula name is not recognized.</exception>
    public static CydaDexFormula Create(Range formulaCell, ICoiEvent udfEvent)
    {
        // The formula name is matched case-sensitively. Any other name, including null, throws.
        var formulaName = udfEvent.GetProperty("NAME") as string;
        switch (formulaName)
        {
            case "CYDADEX":
                return new CydaDexFormula(formulaCell, udfEvent);
            case "FDSREPORT":
                return new AlvatecReportFormula(formulaCell, udfEvent);
            default:
                throw new Exception($"Formula not recognized as valid type for CydaDexFormula: {formulaName}");
        }
    }

    /// <summary>
    /// Identifiers and data items are required and throw when blank. Options and the output anchor
    /// are optional and stay null when absent or whitespace.
    /// </summary>
    protected virtual void LoadFromCoiEvent(ICoiEvent udfEvent)
    {
        // Load identifiers input
        var identifiers = udfEvent.GetProperty("IDENTIFIERS") as string;
        var identifiersIsAddress = Convert.ToBoolean(udfEvent.GetProperty("IDENTIFIERS_IS_ADDRESS"));
        if (string.IsNullOrWhiteSpace(identifiers))
        {
            throw new InvalidOperationException("IDENTIFIERS cannot be null");
        }

        identifiers = identifiers.Trim();
        // An address is resolved relative to the formula cell. Otherwise the text itself must look
        // like a set.
        this.Identifiers = identifiersIsAddress ? this.GetIdentifiersFromAddressInput(identifiers) : this.GetFromSetInput(identifiers);

        // Load data items input
        var dataItems = udfEvent.GetProperty("DATA_ITEMS") as string;
        var dataItemsIsAddress = Convert.ToBoolean(udfEvent.GetProperty("DATA_ITEMS_IS_ADDRESS"));
        if (string.IsNullOrWhiteSpace(dataItems))
        {
            throw new InvalidOperationException("DATA_ITEMS cannot be null");
        }

        dataItems = dataItems.Trim();
        this.DataItems = dataItemsIsAddress ? this.GetDataItemsFromAddressInput(dataItems) : this.GetFromSetInput(dataItems);

        // Load Options
        var inputOptions = udfEvent.GetProperty("OPTIONS") as string;
        if (inputOptions != null && !string.IsNullOrWhiteSpace(inputOptions))
        {
            this.KeyValueOptionsString = inputOptions.Trim();
        }

        var outputAnchor = udfEvent.GetProperty("OUTPUT_ANCHOR") as string;
        if (outputAnchor != null && !string.IsNullOrWhiteSpace(outputAnchor))
        {
            this.OutputAnchor = this.GetInputRange(outputAnchor.Trim());
        }
    }

    protected DynamicInput GetIdentifiersFromAddressInput(string address)
    {
        var idsInput = this.GetInputRange(address);
        // A single cell whose text looks like a set is read as that set rather than as a one-cell
        // identifier range.
        if (idsInput.Count == 1)
        {
            string rfSetInput = idsInput.Value as string;
            if (!string.IsNullOrEmpty(rfSetInput) && CouldBeValidSet(rfSetInput.Trim()))
            {
                // in this case we will now be interpreting this as looking for a set within the cell.
                return new DynamicInput(rfSetInput.Trim());
            }
        }

        return new DynamicInput(idsInput);
    }

    private DynamicInput GetFromSetInput(string setInput)
    {
        if (!CouldBeValidSet(setInput))
        {
            throw new InvalidOperationException("input data could not be a valid set");
        }

        return new DynamicInput(setInput);
    }

    internal DynamicInput GetDataItemsFromAddressInput(string address)
    {
        // We just store the range - it's simpler this way and we don't have to pass around element counts in the {axis:[counts], axis:[counts]} format anymore.
        // But that means we need 2 seperate types of AlvatecInputItems - one for address ranges, one for set-names
        var dataItems = this.GetInputRange(address);
        return new DynamicInput(dataItems);
    }

    internal static bool CouldBeValidSet(string input)
    {
        // The most basic idea - this value could be a potential set if it has the = sign - this contains() check is all that is needed.
        return !string.IsNullOrEmpty(input) && input.Contains("=");
    }

    protected virtual Range GetInputRange(string address)
    {
        return this.Utilities.GetInputRangeUsingR1C1Address(this.FormulaCell, address);
    }

    private void ValidateAndThrow()
    {
        // A range on either axis fixes where output goes, so an explicit anchor conflicts with it.
        // With no range on either axis, an anchor is the only placement and is required.
        if (this.Identifiers.Type == DynamicInput.InputType.Range || this.DataItems.Type == DynamicInput.InputType.Range)
        {
            // We can infer the ouput anchors
            if (this.HasOutputAnchor)
            {
                throw new InvalidOperationException(
                    "Cannot specify an output anchor if identifiers or data items is a reference");
            }
        }

        if (this.Identifiers.Type != DynamicInput.InputType.Range && this.DataItems.Type != DynamicInput.InputType.Range)
        {
            if (!this.HasOutputAnchor)
            {
                throw new InvalidOperationException(
                                    "Must specify an output anchor if identifiers and data items are both not references");
            }
        }
    }

    /// <summary>
    ///     Returns the formula description. Used for debugging
    /// </summary>
    /// <returns> String representation of the formula</returns>
    protected string FormulaDescription()
    {
        // Every part is read unguarded, so Identifiers and DataItems must already be loaded when
        // this is called.
        string[] stringParts =
            {
                string.Format("=CYDADEX at {0}", this.FormulaCell.SafeGetAddress()),
                string.Format(
                    "Identifiers is {0}", this.Identifiers.Type == DynamicInput.InputType.Range
                    ? string.Format("Range referencing {0}", this.Identifiers.Range.SafeGetAddress())
                    : $"Set with value of `{this.Identifiers.Set}`"),
                string.Format(
                    "Data Items is {0}", this.DataItems.Type == DynamicInput.InputType.Range
                    ? string.Format("Range referencing {0}", this.DataItems.Range.SafeGetAddress())
                    : $"Set with value of `{this.DataItems.Set}`"),
                string.Format(
                    "Options is {0}",
                    this.HasUserSpecifiedKeyValueOptions ? $"provided and has a value of `{this.KeyValueOptionsString}`" : "not provided"),
                string.Format(
                    "Output Anchor is {0}",
                    this.HasOutputAnchor
                    ? $"provided and references {this.OutputAnchor.SafeGetAddress()}"
                    : "not provided")
            };
        return string.Join(", ", stringParts);
    }

    public override bool Equals(object obj)
    {
        var other = obj as CydaDexFormula;
        // Equality and hashing use only the address, so two formula objects at the same cell count
        // as the same formula in sets and dictionaries.
        return other != null && this.Address == other.Address;
    }

    public override int GetHashCode()
    {
        return this.Address.GetHashCode();
    }

    /// <summary>
    /// Returns the address, used for logging
    /// </summary>
    /// <returns>The formula address</returns>
    public override string ToString()
    {
        return this.Address;
    }

    private class RangeGetter : IRangeGetter
    {
        public Range GetInputRangeUsingR1C1Address(Range formulaCell, string r1C1Address)
        {
            // Open the range
            string a1Address;
            try
            {
                var app = formulaCell.Application;

                // Convert the R1C1 to an A1 style address
                a1Address = app.ConvertFormula(r1C1Address, XlReferenceStyle.xlR1C1, XlReferenceStyle.xlA1, System.Type.Missing, formulaCell);
            }
            catch (Exception)
            {
                throw new Exception($"ConvertFormula failed for converting R1C1 to A1 in GetRange: {r1C1Address}");
            }

            // A result starting with "-" is treated as a failed conversion.
            if (a1Address.StartsWith("-"))
            {
                throw new ArgumentException($"Failed to convert R1C1 address to A1: {r1C1Address}");
            }

            return this.GetInputRangeUsingA1Address(formulaCell, a1Address);
        }

        public Range GetInputRangeUsingA1Address(Range formulaCell, string a1Address)
        {
            Range result = null;
            try
            {
                var app = formulaCell.Application;

                // Convert the A1 Address into a range
                result = formulaCell.Worksheet.Range[a1Address];

                // An input range that overlaps its own formula cell is rejected as circular.
                if (app.Intersect(formulaCell, result) != null)
                {
                    throw new CircularReferenceException("Failed to get input range because circular reference is detected");
                }

                return result;
            }
            catch (CircularReferenceException)
            {
                // This rethrows the circular reference as is, so the general catch below does not
                // turn it into a generic failure.
                throw;
            }
            catch (Exception)
            {
                throw new Exception($"Failed to get range for address: {a1Address}");
            }
        }
    }
}
}
