/*
 * Exposes a component's methods by name for late-bound calls. At construction, every non-public
 * instance method marked with FunctionSupportAttribute whose signature matches (Array, ref object)
 * is bound into a name-to-delegate map. Execute looks up the name, passes the arguments as an
 * Array and returns whatever the method stored in result, logging the call through the browser
 * when one is set. Any failure is logged and turned into a null result.
 */
using BelreVo.Interop.Browser;
using BelreVo.Utilities.Atlas;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Text;

namespace BelreVo.Platform.Browser.Toolbar
{
    [AttributeUsage(AttributeTargets.Method)]
    public class FunctionSupportAttribute : Attribute
    {
        /// <summary>
        /// If set, this overrides the exposed function name; when null or empty, the method name
        /// with its first letter lowered is used instead.
        /// </summary>
        public string Name;
    }

    public class FunctionSupportImpl : IFunctionSupport
    {
        /// <summary>
        /// Marked methods must return void and take (Array, ref object) to bind; the method returns
        /// its value through result.
        /// </summary>
        private delegate void SupportedFunctionDelegate(Array arguments, ref object result);

        private readonly object component;
        private readonly BrowserWindow browser;
        private readonly Dictionary<string, SupportedFunctionDelegate> delegateMap;

        public FunctionSupportImpl(object component)
        {
            this.component = component;
            delegateMap = BuildDelegateMap(component);
        }

        public FunctionSupportImpl(object component, BrowserWindow browser) 
            : this(component)
        {
            this.browser = browser;
        }

        /// <summary>
        /// An unknown name throws KeyNotFoundException inside the try and yields null. Arguments
        /// that are not an Array arrive as null. The QuickAction log entry is written only after
        /// the call succeeds.
        /// </summary>
        public object Execute(string functionName, object arguments)
        {
            try
            {
                object result = null;
                delegateMap[functionName](arguments as Array, ref result);
                if (browser != null)
                {
                    browser.LogProperty(functionName, "QuickAction");
                }
                return result;
            }
            catch (Exception e)
            {
                Log.Error("Error invoking supported function", e);
                return null;
            }
        }

        public System.Array GetSupportedFunctions()
        {
            return delegateMap.Keys.ToArray();
        }

        private static Dictionary<string, SupportedFunctionDelegate> BuildDelegateMap(object component)
        {
            var functionNameToDelegateMap = new Dictionary<string, SupportedFunctionDelegate>();
            // Only non-public instance methods are scanned, so marked public methods are never
            // exposed. Private methods declared in base classes are not returned by GetMethods
            // either.
            var methodInfos = component.GetType().GetMethods(BindingFlags.NonPublic | BindingFlags.Instance);

            foreach (var methodInfo in methodInfos)
            {
                var attribute = Attribute.GetCustomAttribute(methodInfo, typeof(FunctionSupportAttribute), false) as FunctionSupportAttribute;
                if (attribute != null)
                {
                    var supportedFunctionDelegate = GetSupportedFunctionDelegate(component, methodInfo);
                    if (supportedFunctionDelegate == null)
                    {
                        Log.Warn("Encountered invalid supported function: " + methodInfo.Name);
                        continue;
                    }

                    var functionName = string.IsNullOrEmpty(attribute.Name) ? GetImproperCaseName(methodInfo.Name) : attribute.Name;
                    // Add throws on a duplicate key, so two methods that resolve to the same name
                    // make construction fail.
                    functionNameToDelegateMap.Add(functionName, supportedFunctionDelegate);
                }
            }

            return functionNameToDelegateMap;
        }

        private static SupportedFunctionDelegate GetSupportedFunctionDelegate(object component, MethodInfo methodInfo)
        {
            // With throwOnBindFailure set to false, a signature mismatch returns null instead of
            // throwing; the caller logs it and skips the method.
            return Delegate.CreateDelegate(typeof(SupportedFunctionDelegate), component, methodInfo, false) as SupportedFunctionDelegate;
        }

        /// <summary>
        /// Lowers only the first character: "Refresh" becomes "refresh", "X" becomes "x", and null
        /// or empty becomes an empty string.
        /// </summary>
        private static string GetImproperCaseName(string name)
        {
            if (string.IsNullOrEmpty(name))
            {
                return string.Empty;
            }

            var functionNameBuilder = new StringBuilder(char.ToLowerInvariant(name[0]).ToString());

            if (name.Length > 1)
            {
                functionNameBuilder.Append(name.Substring(1));
            }

            return functionNameBuilder.ToString();
        }
    }
}
