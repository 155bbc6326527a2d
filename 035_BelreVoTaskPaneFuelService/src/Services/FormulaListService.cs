/*
 * Fetches the formula list through the get_formula_list request and deserializes it; on a null
 * reply or a caught error the caller gets a newly constructed FormulaListResults instead of null.
 */
using System;
using Newtonsoft.Json;
using BelreVo.TaskPane.FuelService.Models;

namespace BelreVo.TaskPane.FuelService.Services
{
  internal static class FormulaListService
  {

    internal static FormulaListResults GetFormulaList(FormulaListServiceArgs args)
    {
      FormulaListResults service = new FormulaListResults();

      try
      {
        var request = ServiceManager.ServiceRequest("get_formula_list", args);
        var results = JsonConvert.DeserializeObject<FormulaListResults>(request);

        if (results != null)
          service = results;
      }
      catch (ArgumentException exception)
      {
        ServiceManager.LogException(exception);
      }
      catch (InvalidOperationException exception)
      {
        ServiceManager.LogException(exception);
      }
      
      return service;
    }
  }
}
