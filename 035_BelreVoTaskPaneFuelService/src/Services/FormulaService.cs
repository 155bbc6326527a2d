/*
 * Loads one formula through the get_formula request, passing args.ForceRefresh along; a non-null
 * reply gets its argument IDs filled from their keys and is marked Loaded, otherwise the caller
 * gets a new Formula this method never marks Loaded.
 */
using System;
using BelreVo.TaskPane.FuelService;
using BelreVo.TaskPane.FuelService.Models;
using Newtonsoft.Json;

namespace BelreVo.TaskPane.FuelService.Services
{
  internal static class FormulaService
  {

    internal static Formula GetFormula(FormulaServiceArgs args)
    {
      var service = new Formula();

      try
      {
        var request = ServiceManager.ServiceRequest("get_formula", args, args.ForceRefresh);
        var formula = JsonConvert.DeserializeObject<Formula>(request);
        
        if (formula != null)
        {
          service = formula;
          service.SetupArgumentIds();
          service.Loaded = true;
        }
      }
      catch (Exception exception)
      {
        ServiceManager.LogException(exception);
      }
      return service;
    }
  }
}
