/*
 * Enums that name a table formula's kind and its two axes, plus the read-only view of a table
 * after processing. IProcessedTable gathers the parsed formula, the options, the input data and
 * the gap info. It also holds the Excel cells where the labels and the body begin.
 */
using System.Collections.Generic;
using Excel = Microsoft.Office.Interop.Excel;

namespace BelreVo.LEO.CoiHook.CydaDex
{
  // If TableFormulaType changes, configuration in AtlExtractionExcelRenderingUtilitiesV2.cs
  // should be changed to match.
  public enum TableFormulaType
  {
    AuditableCydaDex,
    CydaDex,
    AlvatecReport
  }

  public enum TableAxis
  {
    X,
    Y
  }

  /// <summary>
  /// Axis properties place data items, identifiers and options on X or Y. The three starting-cell
  /// ranges anchor the axis labels and the table body in the sheet.
  /// </summary>
  public interface IProcessedTable
  {
    CydaDexFormula Formula { get; }
    TableAxis DataItemsAxis { get; }
    TableAxis IdentifiersAxis { get; }
    IEnumerable<object> DataItemsInputData { get; }
    bool DataItemsInRow { get; }
    OutputInfo DataOutputInfo { get; }
    IGapInfo GapInfo { get; }
    bool HasSet { get; }
    IEnumerable<object> IdentifiersInputData { get; }
    Dictionary<int, CydaDexOptions> InputOptions { get; }
    TableAxis OptionsAxis { get; }
    Excel.Range TableBodyStartingCell { get; }
    CydaDexOptions TableOptions { get; }
    Excel.Range XAxisLabelStartingCell { get; }
    Excel.Range YAxisLabelStartingCell { get; }
    bool UseNamesAsLabelsIfDescriptionIsBlank { get; }
    DataItemFormat.NumberFormatType DefaultNumberFormat { get; }
    TableFormulaType FormulaType { get; }
  }
}
