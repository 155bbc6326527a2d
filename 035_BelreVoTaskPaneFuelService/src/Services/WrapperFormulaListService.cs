/*
 * Fetches formulas through get_wrapper_formula_list; unlike the plain list fetch, every exception
 * type is caught and logged, and a null reply or failure yields a new FormulaListResults.
 */
using System;
using Newtonsoft.Json;
using BelreVo.TaskPane.FuelService;
using BelreVo.TaskPane.FuelService.Models;

namespace BelreVo.TaskPane.FuelService.Services
{
  internal static class WrapperFormulaListService
  {

    internal static FormulaListResults GetWrapperFormulaList(WrapperFormulaListServiceArgs args)
    { 
      var service = new FormulaListResults();

      try
      {
        var request = ServiceManager.ServiceRequest("get_wrapper_formula_list", args);
        var results = JsonConvert.DeserializeObject<FormulaListResults>(request);

        if (results != null)
          service = results;
      }
      catch (Exception exception)
      {
        ServiceManager.LogException(exception);
      }

      return service;
    }
  }
}
