/*
 * Requests a resource from the data service and returns the response data as a string.
 */
using System;
using BelreVo.Interop.DataService;

namespace ScriptBuilder
{
  public class ServiceCalls
  {
    public static Boolean ServiceCall(String value, out String output)
    {
      IExecutor executor = new Executor();
      IRequest request = executor.CreateRequest("MarqueeResourceService", "");
      request.SetParameter(0, "RESOURCE", value);

      // Up to ten attempts with no delay. Only status 200 succeeds; otherwise output is empty and
      // false is returned.
      for(int i = 0; i<10; i++)
      {
        IResponse response = executor.Execute(request);
        if ((int)response.StatusLevel == 200)
        {
          output = response.DataAsString;
          return true;
        }
      }

      output = "";
      return false;
    }
  }
}
