/*
 * Maps function names to handlers that take and return one object. Execute looks up the name and
 * invokes the handler. Any exception is logged and gives null, including the one thrown for an
 * unregistered name. The indexer setter adds a handler or replaces an existing one, and the getter
 * throws for an unknown name.
 */
using BelreVo.Interop.Browser;
using BelreVo.Utilities.Atlas;
using System;
using System.Collections.Generic;
using System.Linq;

namespace BelreVo.Platform.Browser {
    public class FunctionSupport : IFunctionSupport {
        public FunctionSupport() { }
        private Dictionary<string, Func<object, object>> functions =
            new Dictionary<string, Func<object, object>>();

        public object Execute(string functionName, object arguments) {
            try { return this.functions[functionName].Invoke(arguments); }
            catch (Exception e) {
                BelreVo.Utilities.Atlas.Log.Error("FunctionSupport - error executing javascript.", e);
            }
            return null;
        }
        public Array GetSupportedFunctions() { return this.functions.Keys.ToArray(); }

        public Func<object, object> this[string key] {
            get { return functions[key]; }
            set { functions[key] = value; }
        }
    }
}
