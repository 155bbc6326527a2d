/*
 * Loads a fact-search menu from a JSON object returned by a caller's delegate, checks each
 * entity's entries and turns the valid ones into captioned link options, then copies the report
 * parameters. Fetch must run before EntityOptions or ReportParameters are read, because both
 * return null until a load succeeds. A failed load leaves earlier results in place, while a
 * successful one replaces both dictionaries.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.TaskPane.Lib
{
  using System;
  using System.Collections.Generic;
  using System.Text.RegularExpressions;

  public class FactSearchMenuItemConfig
  {
    public class Option
    {
      public String Caption;
      public String Link;
      public readonly IList<Option> SubOptions = default;
    }

    protected class PersistedConfigEntityEntry
    {
      public String Caption { get; set; }
      public String Report { get; set; }
    }

    protected class PersistedConfig
    {
      public Dictionary<String, List<PersistedConfigEntityEntry>> Entities { get; set; }
      public Dictionary<String, String> Parameters { get; set; }
    }

    /// <summary>
    /// The report pattern is anchored, so a report passes only when every character is allowed:
    /// "a/b" fails. The caption pattern is not, so a caption passes when any allowed character
    /// appears.
    /// </summary>
    private const String CaptionRegexPattern = @"[A-Za-z0-9 -]+";
    private const String ReportRegexPattern = @"\A[A-Za-z0-9 ]+\z";
    private const String SyvaRelUriPrefix = "syvarel://belrevo/";
    /// <summary>
    /// Supplies the menu content; Fetch casts its result to JObject, so any other type is caught
    /// and logged as a parse error.
    /// </summary>
    private readonly Func<Object> _getMenuItemStreamDelegate;

    private IDictionary<String, IList<Option>> _entityOptions;

    private IDictionary<String, String> _reportParameters;

    public IDictionary<String, IList<Option>> EntityOptions
    {
      get
      {
        return _entityOptions;
      }
    }

    public IDictionary<String, String> ReportParameters
    {
      get
      {
        return _reportParameters;
      }
    }

    public FactSearchMenuItemConfig(Func<Object> getMenuItemStreamDelegate)
    {
      this._getMenuItemStreamDelegate = getMenuItemStreamDelegate;
    }

    public void Fetch()
    {
      Regex captionRegex = new Regex(CaptionRegexPattern);
      Regex reportRegex = new Regex(ReportRegexPattern);

      // This check runs outside the try, so a missing delegate reaches the caller as an exception
      // instead of only being logged.
      if (this._getMenuItemStreamDelegate is null)
      {
        throw new ArgumentException("No delegate function set to retrieve menu's stream.");
      }

      PersistedConfig persistedConfig = null;

      try
      {
        // A non-JObject result or a deserialization failure is only logged; persistedConfig stays
        // null and the check below ends Fetch.
        JObject jsonObject = (JObject)this._getMenuItemStreamDelegate.Invoke();

        JsonSerializer serializer = new JsonSerializer();
        persistedConfig = serializer.Deserialize<PersistedConfig>(new JTokenReader(jsonObject));
      }
      catch (Exception ex)
      {
        TPLogger.Error("Error parsing on-line resource. Exception message: " + ex.Message);
      }

      if (persistedConfig is null || persistedConfig.Entities is null || persistedConfig.Parameters is null)
      {
        TPLogger.Error($"Invalid FactSearch Menu Config.");
        return;
      }

      // The options dictionary is replaced before the loop, so no options from a previous Fetch
      // carry over.
      this._entityOptions = new Dictionary<String, IList<Option>>();

      foreach (String entityType in persistedConfig.Entities.Keys)
      {
        IList<Option> collectedOptions = new List<Option>();
        foreach (PersistedConfigEntityEntry entry in persistedConfig.Entities[entityType])
        {
          // A null Caption or Report is treated as malconfigured and the entry is skipped.
          if (entry.Caption is null || entry.Report is null
              || !captionRegex.IsMatch(entry.Caption) || !reportRegex.IsMatch(entry.Report))
          {
            TPLogger.Error(@"Malconfigured FactSearch Menu Config.");
            continue;
          }

          String linkTo = SyvaRelUriPrefix + entry.Report;
          collectedOptions.Add(new Option {Caption = entry.Caption, Link = linkTo});
        }

        // An entity type whose entries were all rejected is left out, so EntityOptions never holds
        // an empty list.
        if (collectedOptions.Count != 0)
        {
          this._entityOptions.Add(entityType, collectedOptions);
        }
      }

      // Parameters are copied without any validation, unlike entity entries.
      this._reportParameters = new Dictionary<String, String>(persistedConfig.Parameters);
    }
  }
}
