/*
 * Builds one DataContent from state keys formed by joining a prefix with a field name. For the
 * prefix "DATA1_", the keys are "DATA1_NAME", "DATA1_FORMULA" and "DATA1_ATTR". The name and
 * formula are required and throw ArgumentException when missing or empty. The attributes are
 * optional key=value pairs separated by '|'.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Model.SYVAREL.SyvarelContent;
using BelreVo.Platform.ApplicationInterface;

namespace BelreVo.Platform.Application.ICS.Model.SYVAREL.ContentGenerator
{
  internal class DataContentGenerator
  {
    private readonly IApplicationState _state;

    private readonly string _dataPrefix;
    private readonly string _dataArgument;

    public const string NameKey = "NAME";
    private const string FormulaKey = "FORMULA";
    private const string AttributeKey = "ATTR";

    private DataContentGenerator(IApplicationState state, string dataPrefix)
    {
      Contract.Requires(state != null, "state != null");
      Contract.Requires(!String.IsNullOrEmpty(dataPrefix), "!string.IsNullOrEmpty(dataPrefix)");

      _state = state;
      // The trimmed prefix appears only in error messages, e.g. "DATA1", while key lookups keep
      // the original prefix with its underscore.
      _dataPrefix = dataPrefix.TrimEnd('_');
      // The doubled braces leave a literal {0} placeholder after the prefix, and string.Format
      // later fills it with the field name.
      _dataArgument = $"{dataPrefix}{{0}}";
    }

    public static DataContent ExtractDataContent(IApplicationState state, string dataPrefix)
    {
      var gen = new DataContentGenerator(state, dataPrefix);

      var label = gen.ExtractLabel();
      var formula = gen.ExtractFormula();
      var newDataContent = new DataContent(label, formula);
      
      gen.AddOptionalContent(newDataContent);

      return newDataContent;
    }

    private string ExtractLabel()
    {
      var key = string.Format(_dataArgument, NameKey);
      string label;
      // An empty name counts as missing, as does an absent key.
      if (_state.Read(key, out label) && !string.IsNullOrEmpty(label))
      {
        return label;
      }

      throw new ArgumentException($"Data object {_dataPrefix} needs {NameKey}.");
    }

    private string ExtractFormula()
    {
      var key = string.Format(_dataArgument, FormulaKey);
      string formula;
      if (_state.Read(key, out formula) && !string.IsNullOrEmpty(formula))
      {
        return formula;
      }

      throw new ArgumentException($"Data object {_dataPrefix} needs {key}.");
    }

    private void AddOptionalContent(DataContent data)
    {
      Dictionary<string, string> atts;
      if (TryExtractAttributes(out atts))
      {
        data.Attributes = atts;
      }
    }

    private bool TryExtractAttributes(out Dictionary<string, string> attrs)
    {
      // When ATTR is absent, attrs stays null and the DataContent's Attributes are left untouched.
      attrs = null;

      string atts;
      if (_state.Read(string.Format(_dataArgument, AttributeKey), out atts))
      {
        attrs = ContentGeneratorHelpers.ParseKeyValuePairs(atts,
          $"Attributes of {_dataPrefix} are incorrectly formatted.");
        return true;
      }

      return false;
    }
  }
}
