/*
 * Script-callable handlers that read and write navigation settings through a NavigationProperties
 * object. All of them are registered under the PromisesController namespace. Each handler receives
 * the script's argument array and may fill `result`. A setter given the wrong number or type of
 * arguments returns silently and changes nothing. A getter whose key is absent leaves `result` as
 * it was. Mutable and match properties are kept in the shared State dictionary under two fixed
 * keys, so anything else that reads State sees the same entries.
 */
using BelreVo.Platform.Browser.JavascriptRegistration;
using BelreVo.Interop.Browser;
using System;

namespace BelreVo.Platform.Browser {
    public class NavigationFunctions : FunctionNotary {
        /// <summary>
        /// Keys inside NavigationProperties.State, not names exposed to scripts.
        /// </summary>
        private const string MutablePropertiesName = "MutableProperties";
        private const string NavigationMatchPropertiesName = "NavigationMatchProperties";

        /// <summary>
        /// Function names that scripts call. RegisterFunctionHelper binds them to the handlers
        /// below.
        /// </summary>
        private const string SetMutablePropertiesName = "setMutableProperties";
        private const string GetMutablePropertiesName = "getMutableProperties";

        private const string SetNavigationMatchPropertiesName = "setNavigationMatchProperties";
        private const string GetNavigationMatchPropertiesName = "getNavigationMatchProperties";

        private const string SetNavigationEnabledName = "setNavigationEnabled";
        private const string SetNavigationMatchAllName = "setNavigationMatchAll";
        
        
        private NavigationProperties navigationProperties;

        public NavigationFunctions(NavigationProperties navigationProperties) {
            this.navigationProperties = navigationProperties;
        }

        public void SetMutableProperties(Array arguments, ref object result) {
            if (arguments.Length != 1)
                return;

            var obj = arguments.GetValue(0) as IJavaScriptObject;
            if (obj == null)
                return;

            // Replaces any earlier value, so the last call wins. Calls with zero or two or more
            // arguments are ignored.
            this.navigationProperties.State[MutablePropertiesName] = obj.ToComponentApplicationState();
        }

        /// <summary>
        /// Ignores its arguments. A value stored by SetMutableProperties is turned back into a
        /// script object.
        /// </summary>
        public void GetMutableProperties(Array arguments, ref object result) {
            if (!this.navigationProperties.State.ContainsKey(MutablePropertiesName))
                return;

            result = JavaScriptObjectBuilder.FromObject(this.navigationProperties.State[MutablePropertiesName]);
        }

        public void SetNavigationMatchProperties(Array arguments, ref object result) {
            if (arguments.Length != 1)
                return;

            var obj = arguments.GetValue(0) as IJavaScriptObject;
            if (obj == null)
                return;

            // Stored apart from the mutable properties, so setting one never changes the other.
            this.navigationProperties.State[NavigationMatchPropertiesName] = obj.ToComponentApplicationState();
        }

        public void GetNavigationMatchProperties(Array arguments, ref object result) {
            if (!this.navigationProperties.State.ContainsKey(NavigationMatchPropertiesName))
                return;

            result = JavaScriptObjectBuilder.FromObject(this.navigationProperties.State[NavigationMatchPropertiesName]);
        }

        public void SetNavigationMatchAll(Array arguments, ref object result) {
            if (arguments.Length != 1)
                return;

            var matchAll = arguments.GetValue(0);
            // Only a boxed bool is accepted. Script values such as "true" or 1 are dropped without
            // error.
            if (!(matchAll is bool))
                return;
            // When backed by NavigationPropertiesWrapper, this setter raises PropertyChanged,
            // which NavigationPropertiesDispatcher pushes to the script property.
            this.navigationProperties.NavigationMatchAll = (bool)matchAll;
        }

        public void SetNavigationEnabled(Array arguments, ref object result) {
            if (arguments.Length != 1)
                return;

            var enabled = arguments.GetValue(0);
            if (!(enabled is bool))
                return;
            this.navigationProperties.IsNavigationEnabled = (bool)enabled;
        }

        // registration helpers
        private void RegisterFunctionHelper(string namespaceName, FunctionRegistry registry) {
            registry.RegisterFunction(SetMutablePropertiesName, namespaceName, SetMutableProperties);
            registry.RegisterFunction(GetMutablePropertiesName, namespaceName, GetMutableProperties);
            registry.RegisterFunction(SetNavigationMatchPropertiesName, namespaceName, SetNavigationMatchProperties);
            registry.RegisterFunction(GetNavigationMatchPropertiesName, namespaceName, GetNavigationMatchProperties);
            registry.RegisterFunction(SetNavigationEnabledName, namespaceName, SetNavigationEnabled);
            registry.RegisterFunction(SetNavigationMatchAllName, namespaceName, SetNavigationMatchAll);
        }

        // FunctionNotary Implementation
        // All methods that register functions on PromiseController
        public void RegisterPromiseFunctionsWithRegistry(PromiseFunctionRegistry registry) {
            RegisterFunctionHelper(JSNamespace.PromisesController, registry);
        }
    }
}
