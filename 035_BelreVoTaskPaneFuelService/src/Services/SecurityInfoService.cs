/*
 * Looks up security info for a set of symbols through get_security_info; on an exception, logged,
 * the caller gets a new SecurityInfoResponse with Results null, and a null reply is returned
 * unchecked.
 */
using System;
using Newtonsoft.Json;
using BelreVo.TaskPane.FuelService;
using BelreVo.TaskPane.FuelService.Models;

namespace BelreVo.TaskPane.FuelService.Services
{
  internal static class SecurityInfoService
  {

    internal static SecurityInfoResponse GetSecurityInfo(SecurityInfoServiceArgs args)
    { 
      var service = new SecurityInfoResponse();

      try
      {
        var request = ServiceManager.ServiceRequest("get_security_info", args);
        service = JsonConvert.DeserializeObject<SecurityInfoResponse>(request);
      }
      catch (Exception exception)
      {
        ServiceManager.LogException(exception);
      }

      return service;
    }
  }
}
