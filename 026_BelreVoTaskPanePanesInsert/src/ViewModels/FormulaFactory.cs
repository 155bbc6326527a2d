/*
 * Caches formula definitions and name-validity flags fetched through ServiceManager, keyed by
 * name, screening flag, merge-dates flag and the current external arguments. GetFormula and
 * Validate read the caches under the shared Mutex and call the service only for missing entries,
 * then store what comes back. Validate also keeps any formulas the service returns along with its
 * validation answers. Setting ExternalArguments rebuilds the key suffix and marks each argument as
 * an invalid formula name. GetFormulaSkipCache forces a refetch and raises
 * FormulaDefinitionChanged so views can reload. Changing ExternalArguments or IsMergeDatesEnabled
 * changes every key built afterwards, so entries stored under the earlier settings are no longer
 * found.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using BelreVo.TaskPane.FuelService;
using BelreVo.TaskPane.FuelService.Models;
using BelreVo.TaskPane.FuelService.Services;
using BelreVo.TaskPane.Lib;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Panes.Insert.ViewModels
{
    public static class FormulaFactory
    {
        /// <summary>
        /// Carries the name exactly as passed to GetFormulaSkipCache, plus the screening flag of
        /// the formula that was refetched.
        /// </summary>
        public class FormulaDefinitionChangedEventArgs : EventArgs
        {
            public FormulaDefinitionChangedEventArgs(string name, bool isScreening)
            {
                Name = name;
                IsScreening = isScreening;
            }
            public string Name { get; set; }
            public bool IsScreening { get; set; }
        }

        /// <summary>
        /// Raised synchronously on the thread that called GetFormulaSkipCache, with a null sender,
        /// so handlers that touch UI must marshal the work themselves.
        /// </summary>
        public static event EventHandler<FormulaDefinitionChangedEventArgs> FormulaDefinitionChanged;
        /// <summary>
        /// Guards both caches, the external-argument state and the merge-dates flag; it is held
        /// only for dictionary work and is never held across a service call.
        /// </summary>
        private static readonly object Mutex = new object();
        /// <summary>
        /// Supplies the per-key lock object that GetFormula holds around its check, fetch and
        /// store, without holding Mutex.
        /// </summary>
        private static CountingMutex _countingMutex = new CountingMutex();
        private static readonly Dictionary<string, Formula> FormulaCache = new Dictionary<string, Formula>();
        /// <summary>
        /// Validity flag per key, filled by successful fetches, by service validation and by
        /// PrepopulateValidity.
        /// </summary>
        private static readonly Dictionary<string, bool> ValidityCache = new Dictionary<string, bool>();
        private static List<string> _externalArguments = new List<string>();
        /// <summary>
        /// Comma-joined non-blank external arguments, which ToKey appends to every cache key; empty
        /// when none are set.
        /// </summary>
        private static string _externalArgumentsKey = "";
        private static bool _isMergeDatesEnabled = false;

        public static List<string> ExternalArguments
        {
            get
            {
                lock (Mutex)
                {
                    // Returns a copy, so callers cannot change the stored list through the getter.
                    return new List<string>(_externalArguments);
                }
            }
            set
            {
                lock (Mutex)
                {
                    // A null value is ignored, leaving the previous arguments and key in place.
                    if (value != null)
                    {
                        _externalArguments = value;
                        _externalArgumentsKey = "";

                        // Builds the key by joining the non-blank arguments with commas, so blanks
                        // do not change it: ["A", " ", "B"] gives "A,B".
                        foreach (string outsideArgument in _externalArguments)
                        {
                            if (!String.IsNullOrWhiteSpace(outsideArgument)
                            )
                            {
                                if (!string.IsNullOrEmpty(_externalArgumentsKey))
                                    _externalArgumentsKey += ",";
                                _externalArgumentsKey += outsideArgument;
                            }
                        }
                        // Pre-populate the validity cache for external arguments
                        // Note - this assumes that external arguments are composed of alphanumeric and underscore characters only
                        foreach (string outsideArgument in _externalArguments)
                        {
                            if (!String.IsNullOrWhiteSpace(outsideArgument))
                            {
                                // Each external argument is marked invalid as a formula name for
                                // both screening and non-screening, under the complete key.
                                PrepopulateValidity(outsideArgument, false, true); // ! ------ For some reason, all the external arguments treated as Screening, so caching as both for now
                                PrepopulateValidity(outsideArgument, false, false);
                            }
                        }
                    }
                }
            }
        }

        public static bool IsUsingExternalArguments
        {
            get
            {
                lock (Mutex)
                {
                    // True for any non-empty list, even one whose entries are all blank and so
                    // leave the key empty.
                    return _externalArguments != null && _externalArguments.Count > 0;
                }
            }
        }

        public static bool IsMergeDatesEnabled
        {
            get
            {
                lock (Mutex)
                {
                    return _isMergeDatesEnabled;
                }
            }
            set
            {
                lock (Mutex)
                {
                    _isMergeDatesEnabled = value;
                }
            }
        }

        /// <summary>
        /// This method retrieves a Formula from the backend and caches the results
        /// </summary>
        /// <param name="name">The name of the currently selected formula</param>
        /// <param name="isScreening">Whether or not we are requesting a Screening formula</param>
        /// <param name="requireFullDefinition">Whether or not we need the definition part. If TRUE, REDCaps are supported. Else, most of ATLAS functionality is supported</param>
        /// <returns></returns>
        public static Formula GetFormula(string name, bool isScreening, bool requireFullDefinition = false)
        {
            // Reads from the cache when possible; with requireFullDefinition set, a cached entry
            // that is not Loaded is discarded and fetched again.
            return GetFormula(name, isScreening, requireFullDefinition, false);
        }

        public static Formula GetFormulaSkipCache(string name, bool isScreening, bool requireFullDefinition)
        {
            // Always calls the service with ForceRefresh and overwrites the cached entry if the
            // result has a name; the event is raised afterwards whether or not that result was
            // stored.
            Formula toReturn = GetFormula(name, isScreening, requireFullDefinition, true);
            if (FormulaDefinitionChanged != null)
                FormulaDefinitionChanged(null, new FormulaDefinitionChangedEventArgs(name, isScreening));
            return toReturn;
        }

        private static Formula GetFormula(string name, bool isScreening, bool requireFullDefinition, bool skipCache)
        {
            // Upper-casing makes lookups case-insensitive here and in IsFormulaInCache and
            // RemoveFormula, which do the same.
            name = name.ToUpper();
            string cacheKey = ToKey(name, isScreening);
            // Placeholder only; it is replaced either by the cached entry or by the service
            // result.
            Formula fr = new Formula();

            var lockObject = _countingMutex.GetLockObject(cacheKey);
            // The cleaner is disposed when the using block ends, after the per-key lock has been
            // released.
            using (_countingMutex.GetCleaner(cacheKey))
            {
                // Callers locking the same object run check, fetch and store one after another, so
                // a later caller finds an earlier caller's stored result instead of calling the
                // service again.
                lock (lockObject)
                {
                    bool foundInCache = false;

                    lock (Mutex)
                    {
                        // Check to see if the full definition detail is required and is not in the cache
                        if (requireFullDefinition && FormulaCache.ContainsKey(cacheKey) && !FormulaCache[cacheKey].Loaded)
                        {
                            FormulaCache.Remove(cacheKey);
                        }

                        // When skipCache is set, the cache is not read here, so the service is
                        // always called with ForceRefresh.
                        if (!skipCache && FormulaCache.ContainsKey(cacheKey))
                        {
                            fr = FormulaCache[cacheKey];
                            foundInCache = true;
                        }
                    }

                    if (!foundInCache)
                    {
                        // The service call runs outside Mutex, so lookups and validations for
                        // other keys are not blocked while it runs.
                        fr = ServiceManager.GetFormula(
                            new FormulaServiceArgs(
                                name,
                                isScreening,
                                _externalArguments,
                                _isMergeDatesEnabled) {ForceRefresh = skipCache});
                        
                        // A result with a null or empty Name counts as not found: it is returned
                        // to the caller but neither cached nor marked valid, so the next request
                        // calls the service again.
                        bool didValidateAndSaveToCache = !String.IsNullOrEmpty(fr.Name);
                        if (didValidateAndSaveToCache)
                        {
                            lock (Mutex)
                            {
                                FormulaCache[cacheKey] = fr;
                                // Marking the key valid here overwrites any earlier false entry,
                                // including one placed by PrepopulateValidity.
                                ValidityCache[cacheKey] = true;
                                if (fr.AlternateNames != null)
                                {
                                    // Each alternate name is marked valid under the same screening
                                    // flag, so Validate accepts it without a service call; the
                                    // formula itself is cached only under the main key.
                                    foreach (var alternateName in fr.AlternateNames)
                                    {
                                        var alternateKey = ToKey(alternateName, isScreening);
                                        ValidityCache[alternateKey] = didValidateAndSaveToCache;
                                    }
                                }
                            }
                        }
                    }
                }
            }

            return fr;
        }

        public static bool IsFormulaInCache(string name, bool isScreening)
        {
            name = name.ToUpper();
            lock (Mutex)
            {
                // Checks only the formula cache, not the validity cache.
                return FormulaCache.ContainsKey(ToKey(name, isScreening));
            }
        }

        public static void RemoveFormula(string name, bool isScreening)
        {
            name = name.ToUpper();
            lock (Mutex)
            {
                string cacheKey = ToKey(name, isScreening);
                if (FormulaCache.ContainsKey(cacheKey))
                {
                    // Only the formula entry is removed; the validity flag for the name stays
                    // cached.
                    FormulaCache.Remove(cacheKey);
                }
            }
        }

        public static void PrepopulateValidity(string code, bool validity, bool isScreening)
        {
            // Null or empty codes are ignored.
            if (string.IsNullOrEmpty(code)) { return; }

            lock (Mutex)
            {
                // Pre-populate the validity cache for external arguments
                // Note - this assumes that external arguments are composed of alphanumeric and underscore characters only
                string formulaKey = ToKey(code, isScreening);
                // An existing entry wins, so a flag already learned from the service or from a
                // successful fetch is never replaced by the pre-populated value.
                if (!ValidityCache.ContainsKey(formulaKey))
                {
                    ValidityCache[formulaKey] = validity;
                }
            }
        }
        
        /// <summary>
        /// Returns one flag per input code, in input order. Codes that are answered by the rules
        /// below or by the validity cache are filled in directly. The rest are sent to the service
        /// in one batch, and each answer is written back to the position recorded in
        /// toValidateIndexes. Example: ["", "12", "ABC"] with ABC uncached first gives [false,
        /// false, false] and queues "ABC" with index 2. Position 2 is then replaced by the
        /// service's answer.
        /// </summary>
        public static List<bool> Validate(List<string> fqlCodes, bool isScreening)
        {
            List<bool> results = new List<bool>(fqlCodes.Count);
            List<string> toValidate = new List<string>();
            List<int> toValidateIndexes = new List<int>();
            lock (Mutex)
            {
                for (int i = 0; i < fqlCodes.Count; i++)
                {
                    string cacheKey = ToKey(fqlCodes[i], isScreening);
                    int number;
                    // Validate the number
                    if (string.IsNullOrEmpty(fqlCodes[i]) || Int32.TryParse(fqlCodes[i], out number))
                    {
                        results.Add(false);
                    }
                    else if (fqlCodes[i].ToUpper() == "SELECT FORMULA")
                    {
                        results.Add(true);
                    }
                    else if (ValidityCache.ContainsKey(cacheKey))
                    {
                                results.Add(ValidityCache[cacheKey]);
                        }
                        else
                        {
                            results.Add(false); // default value
                        toValidate.Add(fqlCodes[i]); // add to informal validation list for ProX
                        toValidateIndexes.Add(i); // save the index of the code in the initial list in order to update results list
                        }
                    }
                }

            if (toValidate.Count > 0)
            {
                List<bool> validationResults = new List<bool>();
                Dictionary<string, Formula> prefetchedFormulas = new Dictionary<string, Formula>();
                // Runs outside Mutex. If the service reports failure, the queued codes stay false
                // and nothing is cached.
                if (ServiceManager.ValidateFqlCodes(new FqlCodeValidationServiceArgs(toValidate, isScreening),
                    ref validationResults, ref prefetchedFormulas))
                {
                    lock (Mutex)
                    {
                        // Relies on validationResults lining up index for index with toValidate.
                        for (int toValidateIndex = 0; toValidateIndex < validationResults.Count; toValidateIndex++)
                        {
                            results[toValidateIndexes[toValidateIndex]] = validationResults[toValidateIndex];
                            string cacheKey = ToKey(toValidate[toValidateIndex], isScreening);
                            // Only fills gaps, because another thread may have stored a flag for
                            // this key while the service call ran.
                            if (!ValidityCache.ContainsKey(cacheKey))
                            {
                                ValidityCache[cacheKey] = validationResults[toValidateIndex];
                            }
                            // Prefetched formulas are looked up by the code as it was sent, and
                            // they only fill gaps in the formula cache.
                            if (prefetchedFormulas != null
                                && prefetchedFormulas.ContainsKey(toValidate[toValidateIndex])
                                && !FormulaCache.ContainsKey(cacheKey))
                            {
                                FormulaCache[cacheKey] = prefetchedFormulas[toValidate[toValidateIndex]];
                            }
                        }
                    }
                }
            }

            return results;
        }
        
        public static ParsedFormula ParseFormula(string fql, bool isScreening)
        {
            // Parses with the current external arguments and merge-dates setting; the result is
            // not cached.
            return ServiceManager.ParseFormula(new FormulaToParse(fql, isScreening, _externalArguments, _isMergeDatesEnabled));
        }
        
        /// <summary>
        /// Because of ConditionalAttribute, calls to this method are compiled out unless
        /// LOG_VALIDATIONS is defined.
        /// </summary>
        [Conditional("LOG_VALIDATIONS")]
        private static void LogValidations(IEnumerable<string> codes)
        {
            foreach (var code in codes)
            {
                TPLogger.Info("Validating the following code:" + code);
            }
        }

        [Conditional("LOG_VALIDATIONS")]
        private static void PrintValidationInfo(string info)
        {
            TPLogger.Info(info);
        }

        /// <summary>
        /// Bools format as "True" or "False", so "ABC" for screening, with merging off and external
        /// arguments "X,Y", gives "ABC+True+False+X,Y"; the suffix reflects the settings at the
        /// time of the call.
        /// </summary>
        private static string ToKey(string name, bool isScreening)
        {
            return name + "+" + isScreening + "+" + _isMergeDatesEnabled + "+" + _externalArgumentsKey;
        }
    }
}
