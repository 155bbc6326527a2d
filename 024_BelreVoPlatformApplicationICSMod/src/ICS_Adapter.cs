namespace BelreVo.Platform.Application.ICS.Model
{
  using System;
  using System.Collections.Generic;
  using System.ComponentModel;
  using System.Diagnostics.CodeAnalysis;
  using Newtonsoft.Json;
  using Serialization;
  using Core;
  using General;

  /// <summary>
  /// Only members marked with JsonProperty are written, so OriginalFrequency stays out of the JSON.
  /// </summary>
  [JsonObject(MemberSerialization.OptIn)]
  public class ICS_Adapter
  {
    // JSON does not like the static property, but we want it to stay like that
    // in case a system does not know this class we should make different namespaces to handle this
    [JsonProperty("VERSION")]
    public static int CurrentVersion
    {
      // Version number sent as "VERSION" so the request server can tell the payload format.
      get { return 2; }
    }

    private IEnumerable<Data> _dataItems = new List<Data>();

    [JsonProperty("DATA_ITEMS")]
    [JsonConverter(typeof(IcsAdapterDataItemsJsonConverter))]
    public IEnumerable<Data> DataItems
    {
      get { return _dataItems; }
      set { _dataItems = value; }
    }

    private string _sTicker = string.Empty;
    private string _sStartDate = string.Empty;
    private string _sEndDate = string.Empty;

    [JsonProperty("TICKER")]
    public string Ticker
    {
      get { return _sTicker; }
      // Ticker and dates start as empty strings and reject null, so serialized output never
      // carries null for them.
      set
      {
        if (value == null)
          throw new ArgumentException("Ticker cannot be null");
        _sTicker = value;
      }
    }

    [JsonProperty("START_DATE")]
    public string StartDate
    {
      get { return _sStartDate; }
      set
      {
        if (value == null)
          throw new ArgumentException("StartDate cannot be null");
        _sStartDate = value;
      }
    }

    [JsonProperty("END_DATE")]
    public string EndDate
    {
      get { return _sEndDate; }
      set
      {
        if (value == null)
          throw new ArgumentException("EndDate cannot be null");
        _sEndDate = value;
      }
    }

    public ICS_Adapter()
    {
    }

    public string ToJson()
    {
      return JsonConvert.SerializeObject(this);
    }

    public static ICS_Adapter FromJson(string json)
    {
      return JsonConvert.DeserializeObject<ICS_Adapter>(json, new IcsAdapterJsonConverter());
    }

    // Minimal information about the Series objects passed between the Charting Library
    // and the RequestServer.

    [JsonObject(MemberSerialization.OptIn)]
    public class Data
    {
      /// <summary>
      /// The Description text of each value is what goes into "STATE" through the enum description
      /// converter.
      /// </summary>
      public enum SeriesState
      {
        [Description("SS_NEW")]
        SS_NEW,       // new series for which data is yet to be requested

        [Description("SS_UPDATED")]
        SS_UPDATED,   // existing series that may already have data attached from the XML Document.
                      // When it is sent to the request server the first time it will just contain
                      // the series name

        [Description("SS_UPDATED_SL")]
        SS_UPDATED_SL, // an existing series that the data has already been requested once. This
                       // time it has the information required for either a Straight Line or
                       // Denominator line (they are exactly the same when it comes to respond to a
                       // ICS_Adapter request)

        [Description("SS_DELETED")]
        SS_DELETED,   // a deleted series. Again because of the way the data manager works the name
                      // is the only value of interest.

        [Description("SS_NOOP")]
        SS_NOOP,        // a series for which there is no unique information - it will not generate
                      // a valid request and no data will be returned for it
      }

      private string _name;
      private string _formula;
      private SeriesState _state;
      private string _frequency;
      private bool _needsTicker;
      private string _transName;
      private string _description;
      private bool _supportsFiscal;
      private string _currency;
      private bool _isDefaultedCurrency;
      private string _originalFrequency = string.Empty;

      /// <summary>
      /// New items start as SS_NEW with NeedsTicker false until the caller sets otherwise.
      /// </summary>
      public Data()
      {
        State = SeriesState.SS_NEW;
        NeedsTicker = false;
      }

      /// <summary>
      /// Strips a formula down to its request-identity part. Only a colon after the last closing
      /// parenthesis counts, so colons inside arguments are kept.
      /// </summary>
      public static string NormalizeFormula(string formula)
      {
        if (string.IsNullOrEmpty(formula))
        {
          return formula;
        }

        var endOfPreamble = formula.LastIndexOf(')');
        // With no closing parenthesis the colon search starts at the beginning of the formula.
        var placeOfSeparator = endOfPreamble == -1 ? 0 : endOfPreamble + 1;
        var colonFoundAt = formula.IndexOf(':', placeOfSeparator);

        var sb = new System.Text.StringBuilder();

        if (colonFoundAt != -1)
        {
          // Text before the colon is kept with trailing spaces removed and ended by ';'; e.g.
          // "A(x) : y" becomes "A(x);".
          sb.Append(formula.Substring(0, colonFoundAt).TrimEnd());
          sb.Append(';');
        }
        else
        {
          // Without a colon, the placeholders varSD, varED and varFRQ are replaced by empty
          // strings so formulas differing only in dates or frequency compare equal.
          var tree = new TernarySearchTree<string>(false);

          tree.Insert("varSD", string.Empty);
          tree.Insert("varED", string.Empty);
          tree.Insert("varFRQ", string.Empty);

          string newFormula = FqlUtils.ReplaceValues(formula, tree);
          sb.Append(newFormula);
        }

        return sb.ToString();
      }

      [JsonProperty("NAME")]
      public string Name
      {
        get { return _name; }
        set { _name = value; }
      }

      [JsonProperty("FORMULA")]
      public string Formula
      {
        get { return _formula; }
        set { _formula = value; }
      }

      [JsonProperty("STATE")]
      [JsonConverter(typeof(EnumTypeDescriptionJsonConverter<SeriesState>))]
      public SeriesState State
      {
        get { return _state; }
        set { _state = value; }
      }

      [JsonProperty("FREQUENCY")]
      public string Frequency
      {
        get { return _frequency; }
        set { _frequency = value; }
      }

      [JsonProperty("NEEDS_TICKER")]
      public bool NeedsTicker
      {
        get { return _needsTicker; }
        set { _needsTicker = value; }
      }

      [JsonProperty("TRANSNAME")]
      public string TransName
      {
        get { return _transName; }
        set { _transName = value; }
      }

      [JsonProperty("DESCRIPTION")]
      public string Description
      {
        get { return _description; }
        set { _description = value; }
      }

      [JsonProperty("SUPPORTS_FISCAL")]
      public bool SupportsFiscal
      {
        get { return _supportsFiscal; }
        set { _supportsFiscal = value; }
      }

      [JsonProperty("CURRENCY")]
      public string Currency
      {
        get { return _currency; }
        set { _currency = value; }
      }

      [JsonProperty("DEFAULTED_CURRENCY")]
      public bool IsDefaultedCurrency
      {
        get { return _isDefaultedCurrency; }
        set { _isDefaultedCurrency = value; }
      }

      public string OriginalFrequency
      {
        get { return _originalFrequency; }
        set { _originalFrequency = value; }
      }
    }
  }
}
