/*
 * Converts portfolio data between three shapes: JavaScript arrays of JavaScriptObject, lists of
 * string-keyed dictionaries, and PortfolioProperties. The dictionary list sits between the other
 * two. ArrayToDictionary and DictionaryToPortfolioProperties lead inward, and
 * PortfolioPropertiesToDictionary and DictionaryToArray lead back out. Malformed JavaScript input
 * is logged and raised as PortfolioConversionError.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Interop.Browser;
using BelreVo.Platform.ApplicationInterface;
using BelreVo.Utilities.Atlas;
using JavaScriptObject = BelreVo.Interop.Browser.JavaScriptObject;

namespace BelreVo.Platform.Browser
{
    public static class PortfolioConversions
    {
        public class PortfolioConversionError: Exception
        {
            public PortfolioConversionError(string message) :base(message)
            {
            }
        }
        
        private static readonly string ConversionErrorMessage = "Unable to convert from object to JavaScriptObject.";
        private static readonly string ImproperArrayMessage = "SetPortfolios was not passed an array.";

        public static List<PortfolioProperties> DictionaryToPortfolioProperties(IEnumerable<Dictionary<string, object>> portfoliosAsDicts)
        {
            List<PortfolioProperties> portfoliosAsProperties = new List<PortfolioProperties>();

            foreach (var portfolioDict in portfoliosAsDicts)
            {
                // Each portfolio gets its own new ArgsMap, so no two PortfolioProperties built
                // here share an instance.
                PortfolioProperties properties = new PortfolioProperties(new ArgsMap());

                foreach (var key in portfolioDict.Keys)
                {
                    properties[key] = portfolioDict[key];
                }
                portfoliosAsProperties.Add( properties );
            }
            return portfoliosAsProperties;
        }

        public static List<Dictionary<string, object>> PortfolioPropertiesToDictionary(IEnumerable<PortfolioProperties> portfoliosAsProperties)
        {
            List<Dictionary<string, object>> portfoliosAsDicts = new List<Dictionary<string, object>>();

            foreach (var portfolioProperty in portfoliosAsProperties)
            {
                var portfolioDict = new Dictionary<string, object>();

                foreach (var pair in portfolioProperty)
                {
                    // Dictionary.Add throws ArgumentException if a portfolio enumerates the same
                    // key twice.
                    portfolioDict.Add(pair.Key, pair.Value);
                }
                portfoliosAsDicts.Add(portfolioDict);
            }
            return portfoliosAsDicts;
        }


        public static List<Dictionary<string, object>> ArrayToDictionary(Array arguments)
        {
            // Only the first element of arguments is read. It must itself be an object[] holding
            // the portfolios; otherwise the call is logged and fails.
            object[] value = arguments.GetValue(0) as object[];
            if (value == null)
            {
                Log.Error(ImproperArrayMessage);
                throw new PortfolioConversionError(ImproperArrayMessage);
            }

            List<Dictionary<string, object>> portfoliosAsMaps = new List<Dictionary<string, object>>();
            foreach (var item in value)
            {
                JavaScriptObject jsPortfolio = item as JavaScriptObject;
                // Every item must be a JavaScriptObject. One bad item aborts the whole conversion,
                // so no partial list is returned.
                if (jsPortfolio == null)
                {
                    Log.Error(ConversionErrorMessage);
                    throw new PortfolioConversionError(ConversionErrorMessage);
                }
                
                // Keys come from GetKeys, and values are read back one by one with GetValue.
                string[] keys = jsPortfolio.GetKeys() as string[];
                Dictionary<string,object> dict = new Dictionary<string, object>();
                foreach (var key in keys)
                {
                    dict.Add( key, jsPortfolio.GetValue(key));
                }
                portfoliosAsMaps.Add(dict);
            }
            return portfoliosAsMaps;
        }

        public static object[] DictionaryToArray(IEnumerable<Dictionary<string, object>> portfoliosAsMaps)
        {
            List<JavaScriptObject> fromArray = new List<JavaScriptObject>();
            foreach (var portfolioMap in portfoliosAsMaps)
            {
                JavaScriptObject jsObject = new JavaScriptObject();
                foreach (var pair in portfolioMap)
                {
                    jsObject.SetValue(pair.Key, pair.Value);
                }
                fromArray.Add(jsObject);
            }
            // ConvertAll copies into a true object[]. Returning JavaScriptObject[] as object[]
            // would give an array whose runtime type still rejects storing other values.
            return Array.ConvertAll<JavaScriptObject, object>(fromArray.ToArray(), item => item);
        }
    }
}
