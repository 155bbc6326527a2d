/*
 * Extension that reads the first element of an argument array as JSON and deserializes it into T.
 * An empty array or any exception yields default(T), and exceptions are logged.
 */
using BelreVo.Utilities.Atlas;
using Newtonsoft.Json;
using System;

namespace BelreVo.LEO.CoiHook.CydaDexBuilder
{
  public static class BrowserFunctionArgumentsParser
  {
    public static T Parse<T>(this Array arguments)
    {
      try
      {
        T result = default;
        if (arguments.Length > 0)
        {
          result = JsonConvert.DeserializeObject<T>(arguments.GetValue(0) as string);
        }

        return result;
      }
      catch (Exception e)
      {
        Log.Error(@"Unable to parse browser function argument", e);
      }

      return default;
    }
  }
}
