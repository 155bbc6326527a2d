/*
 * Wires primitive handlers into a browser control as functions that JavaScript can call. For each
 * handler, PrimitiveNameUtils turns its Name into a namespace and a function name.
 * PrimitiveHandlerJSConverter wraps the handler as a result function, and the wrapper registers it
 * through RegisterFunction. The plural method repeats this for each handler in turn.
 */
using System;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.PrimitiveHandlers.Services.Converters;
using BelreVo.OiRemote.PrimitiveHandlers.Utils;
using BelreVo.OiRemote.Windows.Interfaces;

namespace BelreVo.OiRemote.Windows.Extensions
{
    public static class BrowserControlWrapperExtensions
    {
        /// <summary>
        /// Registers a primtiive handler with the browser control.
        /// </summary>
        public static void RegisterPrimitiveHandler(this IBrowserControlWrapper browserControlWrapper,
            IPrimitiveHandler primitiveHandler)
        {
            if (browserControlWrapper == null)
            {
                throw new ArgumentNullException(nameof(browserControlWrapper));
            }
            if (primitiveHandler == null)
            {
                throw new ArgumentNullException(nameof(primitiveHandler));
            }

            // The tuple comes back namespace first, while RegisterFunction below takes the
            // function name first, so the argument order as written matters.
            var (namespaceName, functionName) = PrimitiveNameUtils.PrimitiveNameToJsPromiseRegistryNames(primitiveHandler.Name);

            browserControlWrapper.RegisterFunction(
                functionName,
                namespaceName,
                PrimitiveHandlerJSConverter.ConvertToJSFunctionHandler(primitiveHandler)
            );
        }

        /// <summary>
        /// Only the sequence is checked here; a null wrapper is caught by RegisterPrimitiveHandler
        /// on the first element, so an empty sequence never touches the wrapper. A null element
        /// throws partway through, and handlers before it stay registered.
        /// </summary>
        public static void RegisterPrimitiveHandlers(this IBrowserControlWrapper browserControlWrapper, 
            System.Collections.Generic.IEnumerable<IPrimitiveHandler> primitiveHandlers)
        {
            if (primitiveHandlers == null)
            {
                throw new ArgumentNullException(nameof(primitiveHandlers));
            }

            foreach (var primitiveHandler in primitiveHandlers)
            {
                browserControlWrapper.RegisterPrimitiveHandler(primitiveHandler);
            }
        }
    }
}
