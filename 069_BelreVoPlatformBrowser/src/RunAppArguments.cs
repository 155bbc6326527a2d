/*
 * Unpacks a run-app call whose first element is the app name and whose second is a JavaScript
 * object of options, and flattens the options into "key=value" strings.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Interop.Browser;

namespace BelreVo.Platform.Browser
{
    public class RunAppArguments
    {
        public RunAppArguments(Array args)
        {
            AppName = (string)args.GetValue(0);
            AppArguments = ParseArguments(args.GetValue(1));
        }

        public string AppName { get; private set; }
        public object[] AppArguments { get; private set; }

        private static object[] ParseArguments(object arguments)
        {            
            var parsedArgs = arguments as JavaScriptObject;
            if (!(arguments is JavaScriptObject))
            {
                throw new System.ArgumentException("Expected JavaScript object, got " + arguments.GetType());
            }
            // Each entry's value is cast to string, so {mode: "full", id: "5"} becomes
            // ["mode=full", "id=5"]; a numeric value makes the cast throw.
            var argMap = parsedArgs.ToDictionary();
            var argsList = new List<string>();
            foreach (var item in argMap)
            {
                argsList.Add(item.Key + '=' + (string)item.Value);
            }

            return argsList.ToArray<object>();
        }
    }
}
