using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Interop.LorraNexAPI;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.Threading;
using log4net;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Model.Services
{
    /// <summary>
    /// Wraps ID Resolutions Widget functionality
    /// </summary>
    public class IDResolutionWrapper : IWidgetResolution
    {
       
        private const string WidgetTestModeKey = "WIDGET_TEST_MODE";
        private const string LocalExchangeKey = "LOCAL_EXCHANGE";
        private readonly bool _unitTestMode;
        /// <summary>
        /// Volatile so that a flag set on one thread is seen by UpdateLocalExchange calls on other
        /// threads.
        /// </summary>
        private volatile bool _preventEmptyStringForLocalExchange;

        private readonly COMThreadLocal<ILorraNexAPI> _widgetApiInstance;

        /// <summary>
        /// Initializes a new instance of <see cref="IDResolutionWrapper"/>
        /// </summary>
        /// <param name="unitTestMode">True to launch in UnitTest mode</param>
        private IDResolutionWrapper(bool unitTestMode)
        {
            _unitTestMode = unitTestMode;
            // The args callback lets each COM instance created for a thread receive the base
            // arguments.
            _widgetApiInstance = new COMThreadLocal<ILorraNexAPI>(() => new LorraNexAPIClass(), () => GenerateArgs());
        }

        /// <summary>
        /// Creates a new instance of <see cref="IDResolutionWrapper"/> for unit test mode.
        /// </summary>
        /// <param name="localExchange"> Local exchange to use </param>
        internal static IDResolutionWrapper CreateWidgetResolutionForUnitTest(string localExchange)
        {
            var wrapper = new IDResolutionWrapper(true);
            wrapper.UpdateLocalExchange(localExchange);
            return wrapper;
        }

        /// <summary>
        /// Creates a new instance of <see cref="IDResolutionWrapper"/>
        /// </summary>
        /// <param name="localExchange"> Local exchange to use </param>
        public static IDResolutionWrapper CreateWidgetResolution(string localExchange)
        {
            var wrapper = new IDResolutionWrapper(false);
            wrapper.UpdateLocalExchange(localExchange);
            return wrapper;
        }

        /// <summary>
        /// Generates the necessary arguments to pass into the <see cref="ILorraNexAPI.SetArgs"/> command.
        /// </summary>
        /// <param name="addedArgs"> Additional arguments to apply. </param>
        /// <returns> String array of arguments </returns>
        /// <remarks>
        /// Note that this method must be kept up to date with any method or field on this type that generates arguments,
        /// since this method is passed to <see cref="COMThreadLocal{T}"/> as a callback.
        /// </remarks>
        private string[] GenerateArgs(params KeyValuePair<string, string>[] addedArgs )
        {
            var arguments = new List<string>();
            foreach (var kvp in addedArgs )
            {
                arguments.Add(string.Format("{0}={1}", kvp.Key, kvp.Value));
            }
            // The test flag is always appended after the added arguments.
            if (_unitTestMode)
            {
                arguments.Add(string.Format("{0}={1}", WidgetTestModeKey, "TRUE"));
            }
            return arguments.ToArray();
        }

        /// <summary>
        /// Returns relevant data for identifier through an API call.
        /// </summary>
        /// <param name="identifiers"> Identifiers to lookup. </param>
        /// <returns> A dictionary of all identifiers mapped to their associated metadata. </returns>
        public IDictionary<string, IdResolutionApiMetadata> FetchIdMetadata(IEnumerable<string> identifiers)
        {
            Contract.Requires(identifiers != null);
            Contract.Requires(!identifiers.Any(id => id == null));

            var ids = new Dictionary<string, IdResolutionApiMetadata>();
            // An empty input returns at once without making a COM call.
            if (!identifiers.Any()) return ids;

            string[] idsAsArray = identifiers.ToArray();

            var identifierOutput = string.Empty;
            _widgetApiInstance.RunAction(() =>
            {
                _widgetApiInstance.Value.FullConversionJSON(idsAsArray, ref identifierOutput, true);
            });

            // Output is matched to input by position, so the JSON array must hold at least one
            // entry per identifier, in the same order. Repeated identifiers keep the last entry.
            IList<IdResolutionApiMetadata> outputData = JsonConvert.DeserializeObject<IList<IdResolutionApiMetadata>>(identifierOutput);
            for (int x = 0; x < idsAsArray.Length; ++x)
            {
                ids[idsAsArray[x]] = outputData[x];
            }
            
            return ids;
        }

        /// <summary>
        /// Sets the local exchange argument to API call
        /// </summary>
        /// <param name="localExchange">  The local exchange to pass as an argument. </param>
        public void UpdateLocalExchange(string localExchange)
        {
            // Only an empty string is rejected once the flag is set; a null value fails at Equals
            // instead.
            if (_preventEmptyStringForLocalExchange && localExchange.Equals(string.Empty))
            {
                throw new ArgumentException("localExchange cannot be string.Empty");
            }

            var args = GenerateArgs(new KeyValuePair<string, string>(LocalExchangeKey, localExchange));

            // Added as well as run, so the same SetArgs can be applied again later, as the method
            // name suggests.
            _widgetApiInstance.AddAndRunAction(() =>
            {
                _widgetApiInstance.Value.SetArgs(args);
            });
        }
        /// <summary>
        /// One-way: nothing here clears the flag once it is set.
        /// </summary>
        public void SignalLocalExchangeCannotBeEmpty()
        {
            _preventEmptyStringForLocalExchange = true;
        }

        /// <summary>
        /// Performs ID Resolution on a series of input identifiers using the desired mode.
        /// </summary>
        /// <param name="inputIdents"> List of identifiers that should be resolved. </param>
        /// <param name="returnAllIds">
        ///     If <value>true</value> then all identifiers associated with the entity that the <paramref name="inputIdents"/> resolve 
        ///     to will be returned from the API. However, no other data will be populated (e.g. <see cref="IdResolutionApiMetadata"/>),
        ///     if you need that data along with all of the IDs please use the <see cref="FetchIdMetadata"/> method.
        /// 
        ///     If <value>false</value> then only the requested ID or no ID will be returned for the respective entities.
        /// </param>
        /// <param name="sanitizedInputs">
        ///     When this method is called, an additional sanitization step is performed on all input data. 
        /// </param>
        /// <returns> Returns the identifier result or results based on the mode that was requested. </returns>
        public IEnumerable<string> PerformWidgetResolve(IEnumerable<string> inputIdents, bool returnAllIds, out IEnumerable<string> sanitizedInputs)
        {
            Contract.Requires(inputIdents != null);
            sanitizedInputs = inputIdents;
            // Sanitization may replace the sequence, so the caller gets the sanitized values back
            // through the out parameter.
            IdentifiersManager.SanitizeIdentifiers(ref sanitizedInputs);
            // Check for unit test mode. In this case, we echo the sanitized identifiers.
            // If not performed here, unit tests would fail
            if (_unitTestMode) return sanitizedInputs;

            var santizedIdents = sanitizedInputs;
            object outputIds = null;

            //callback to UI when widget is done resolving.
            _widgetApiInstance.RunAction(() =>
            {
                _widgetApiInstance.Value.FullConversion(santizedIdents.ToArray(), returnAllIds, ref outputIds);
            });
            sanitizedInputs = santizedIdents;
            // A null or non-string[] result becomes an empty sequence.
            return (outputIds as string[] ?? new string[0]).AsEnumerable();
        }
    }
}
