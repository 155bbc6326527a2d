using BelreVo.Platform.Application.ICS.Core.Serialization.Json;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.SYVAREL.SyvarelContent;
using BelreVo.Platform.Application.ICS.Utilities;
using BelreVo.Platform.ApplicationInterface;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Globalization;
using System.Linq;

namespace BelreVo.Platform.Application.ICS.Model.SYVAREL.ContentGenerator
{
  /// <summary>
  /// On export of an SYVAREL econ series, this class extracts the plot content with the series content containing the
  /// formula, frequency description and supports fiscal frequency fields.
  /// For backwards compatibility there are two ways to extract:
  /// 1. From the active portfolio and identifier fields.
  /// 2. From the formula, frequency, description and supports fiscal frequency fields.
  /// </summary>
  public class EconSeriesPlotContentListGenerator
  {
    #region public constants

    public const string FormulaKey = "FORMULA";
    public const string FrequencyKey = "FREQUENCY";
    public const string DescriptionKey = "DESCRIPTION";
    public const string SupportsFiscalKey = "SUPPORTSFISCAL";

    // Backwards compatibility legacy fields
    public const string IdentifierKey = "IDENTIFIER";
    public const string ActiveSymbolsKey = "ACTIVEPORTFOLIO";

    #endregion public constants

    private readonly IApplicationState _state;

    private EconSeriesPlotContentListGenerator(IApplicationState state)
    {
      Contract.Requires(state != null, "state != null");
      _state = state;
    }

    public static IEnumerable<PlotContent> ExtractPlotContentList(IApplicationState state)
    {
      Contract.Requires(state != null, "state != null");

      var gen = new EconSeriesPlotContentListGenerator(state);

      // Only one series is supported, but an IEnumerable is returned to be consistent with other SYVAREL plot generators
      var series = gen.ExtractSeriesContent();
      var plots = new List<PlotContent>() { new PlotContent(new List<SeriesContent>() { series }) };

      return plots;
    }

    /// <summary>
    /// The presence of FORMULA alone chooses the full field path. Without it, the legacy identifier
    /// JSON is used.
    /// </summary>
    private SeriesContent ExtractSeriesContent()
    {
      string formula;
      if (_state.Read(FormulaKey, out formula))
      {
        // Proper SYVAREL
        return ExtractSeriesContentFromFullParameterList();
      }
      else
      {
        // Legacy Hack
        // Active Portfolio and Identifier fields are used, and are converted into a full SYVAREL format.
        return ExtractSeriesContentFromIdentifier();
      }
    }

    private SeriesContent ExtractSeriesContentFromIdentifier()
    {
      string identifier;
      object[] activeSymbols;
      // activeSymbols is used below without a null check. If both the identifier and this read
      // come back empty, FirstOrDefault is called on whatever the read left behind.
      _state.Read(EconSeriesPlotContentListGenerator.ActiveSymbolsKey, out activeSymbols);

      // We do not want to keep passing the identifier around, etc.
      if (_state.Read<string>(EconSeriesPlotContentListGenerator.IdentifierKey, out identifier))
      {
        // The identifier is cleared in state once it has been read, so a later export does not
        // carry it forward.
        _state.Write(EconSeriesPlotContentListGenerator.IdentifierKey, string.Empty);
      }

      // Backwards-compatibility check: since the identifier switch content off the Active Symbols,
      // when SYVAREL is first brought back from a link it may be missing.
      if (string.IsNullOrEmpty(identifier))
      {
        var firstSymbol = activeSymbols.FirstOrDefault();
        if (firstSymbol != null)
        {
          identifier = NaConvert.Convert<string>(firstSymbol);
        }
      }

      // Older workspaces will not have data cached, but the identifier field should be populated with data.
      if (string.IsNullOrEmpty(identifier))
      {
        throw new SyvarelException("Identifier field cannot be found.");
      }

      IDictionary<string, string> identifierFields;
      try
      {
        identifierFields = JsonConvert.DeserializeObject<IDictionary<string, string>>(
          identifier, new JsonConverter[] {new DictionaryAsArrayConverter<string, string>()});
      }
      catch (Exception)
      {
        throw new SyvarelException(string.Format("Identifier field is not valid json: {0}", identifier));
      }

      // Keys are upper-cased so that JSON keys match the upper-case constants regardless of case.
      // Two keys that differ only in case make ToDictionary throw.
      var identifierDictionary = identifierFields.ToDictionary(x => x.Key.ToUpper(CultureInfo.InvariantCulture), x => x.Value);

      string formula;
      string frequency;
      string description;
      string supportsFiscalString;

      if (!identifierDictionary.TryGetValue(EconSeriesPlotContentListGenerator.FormulaKey, out formula)
        || !identifierDictionary.TryGetValue(EconSeriesPlotContentListGenerator.FrequencyKey, out frequency)
        || !identifierDictionary.TryGetValue(EconSeriesPlotContentListGenerator.DescriptionKey, out description)
        || !identifierDictionary.TryGetValue(EconSeriesPlotContentListGenerator.SupportsFiscalKey, out supportsFiscalString))
      {
        throw GenerateExceptionForMissingArguments();
      }

      // Only the first comma-separated frequency is kept. For example, "M, Q" gives "M". Split
      // always returns at least one element, so the fallback to the chart frequency is not
      // reached.
      var soloChartFrequency = frequency.Split(',');
      frequency = soloChartFrequency.Any() ? soloChartFrequency.First() : FrequencySetting.ChartFrequency.Id;
      frequency = frequency.Trim();

      bool supportsFiscal;
      // Legacy SupportsFiscal must parse as "true" or "false", ignoring case. Anything else
      // throws.
      if (!Boolean.TryParse(supportsFiscalString, out supportsFiscal))
      {
        throw new SyvarelException(string.Format("SupportsFiscal fields is not valid: {0}", supportsFiscalString));
      }

      return CreateSeriesContent(formula, frequency, description, supportsFiscal);
    }

    private SeriesContent ExtractSeriesContentFromFullParameterList()
    {
      string formula;
      string frequency;
      string description;
      bool supportsFiscal;

      // All four fields are required. A SupportsFiscal value that is present but not a boolean
      // fails here with the same missing-arguments message.
      if (!_state.Read(EconSeriesPlotContentListGenerator.FormulaKey, out formula)
        || !_state.Read(EconSeriesPlotContentListGenerator.FrequencyKey, out frequency)
        || !_state.Read(EconSeriesPlotContentListGenerator.DescriptionKey, out description)
        || !ContentGeneratorHelpers.TryExtractBooleanProperty(
          _state, EconSeriesPlotContentListGenerator.SupportsFiscalKey, out supportsFiscal))
      {
        throw GenerateExceptionForMissingArguments();
      }

      return CreateSeriesContent(formula, frequency, description, supportsFiscal);
    }

    private SeriesContent CreateSeriesContent(string formula, string frequency, string description, bool supportsFiscal)
    {
      var seriesContent = new SeriesContent(formula, description, new List<DataContent>(), null, new Dictionary<string, string>(), new Dictionary<string, string>(), false)
      {
        Frequency = FrequencySetting.GetOrCreate(frequency),
        SupportsFiscalFrequency = supportsFiscal
      };

      return seriesContent;
    }

    private SyvarelException GenerateExceptionForMissingArguments()
    {
      return new SyvarelException("Formula, Frequency, Description and SupportsFiscal are all required arguments.");
    }
  }
}
