/*
 * Asks validate_identifier for a symbol's type, optionally with an FQL formula, and treats a
 * non-empty type as a valid identifier. Both boolean helpers go through GetIdentifierType, so a
 * null or empty symbol, a request error or an empty reply all read as invalid without throwing.
 */
using System;
using Newtonsoft.Json;

namespace BelreVo.TaskPane.FuelService.Services
{
  public class ValidateIdentifierServiceArgs : ServiceArgsBase
  {
    public ValidateIdentifierServiceArgs(string symbol, string formula) : base(ServiceVersion.TaskPaneService)
    {
      Symbol = symbol;
      FqlFormula = formula;
    }

    public string Symbol { get; set; }
    public string FqlFormula { get; set; }
  }

  public class ValidateIdentifierInfo
  {
    public string Type { get; set; }
  }

  internal static class ValidateIdentifierService
  {
    internal static string GetIdentifierType(string symbol)
    {
      return GetIdentifierType(symbol, string.Empty);
    }

    /// <summary>
    /// Returns the reply's Type unchanged, which can be null when the reply leaves it out; the
    /// helpers treat null and empty alike.
    /// </summary>
    internal static string GetIdentifierType(string symbol, string formula)
    {
      try
      {
        if (string.IsNullOrEmpty(symbol))
        {
          return string.Empty;
        }

        var args = new ValidateIdentifierServiceArgs(symbol, formula);
        var response = ServiceManager.ServiceRequest("validate_identifier", args);
        var identifierInfo = JsonConvert.DeserializeObject<ValidateIdentifierInfo>(response);

        if (identifierInfo != null)
        {
          return identifierInfo.Type;
        }
      }
      catch (Exception exception)
      {
        ServiceManager.LogException(exception);
      }

      return string.Empty;
    }

    /// <summary>
    /// Takes formula first yet passes symbol first to GetIdentifierType.
    /// </summary>
    internal static bool IsValidIdentifierFormula(string formula, string symbol)
    {
      return !String.IsNullOrEmpty(GetIdentifierType(symbol, formula));
    }

    internal static bool IsValidIdentifier(string symbol)
    {
      return !String.IsNullOrEmpty(GetIdentifierType(symbol));
    }
  }
}
