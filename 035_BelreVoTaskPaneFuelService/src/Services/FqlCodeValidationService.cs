/*
 * Validates a batch of FQL codes through the validate_fql_codes request; the reply's list of
 * booleans and dictionary of formulas are handed back through the ref parameters.
 */
using System;
using System.Collections.Generic;
using BelreVo.TaskPane.FuelService.Models;
using Newtonsoft.Json;

namespace BelreVo.TaskPane.FuelService.Services
{
  internal class FqlCodeValidationReturn
  {
    public List<bool> Results { get; set; }

    public Dictionary<string, Formula> Formulas { get; set; }

    /// <summary>
    /// Json.NET keeps these constructor values when the reply omits a property, so a missing
    /// Results or Formulas still comes back as an empty collection.
    /// </summary>
    public FqlCodeValidationReturn()
    {
      Results = new List<bool>();
      Formulas = new Dictionary<string, Formula>();
    }
  }

  internal static class FqlCodeValidationService
  {
    /// <summary>
    /// Returns true only when the reply deserialized to an object, then hands over the reply's own
    /// collections; on false, including any logged exception, the ref arguments keep what the
    /// caller passed in.
    /// </summary>
    internal static bool ValidateFqlCodes(FqlCodeValidationServiceArgs args, ref List<bool> results, ref Dictionary<string, Formula> formulas)
    {
      try
      {
        var response = ServiceManager.ServiceRequest("validate_fql_codes", args);

        var fqlCodes = JsonConvert.DeserializeObject<FqlCodeValidationReturn>(response);

        if (fqlCodes != null)
        {
          results = fqlCodes.Results;
          formulas = fqlCodes.Formulas;
          return true;
        }
      }
      catch (Exception exception)
      {
        ServiceManager.LogException(exception);
      }

      return false;
    }
  }

}
