/*
 * Builds and caches parsing references per language from two JSON files fetched through the
 * WorkstationFiles service: a language-independent config with regexes, word sets and noun
 * grammar, and a per-language config with more word sets. FetchLanguageReference returns the
 * cached object and bumps its reference count, or downloads, merges and caches a new one with a
 * count of one. ReleaseLanguageReference decrements and evicts at zero, so the next fetch
 * downloads again. The internal classes are the shapes handed out through the interfaces, while
 * the nested config classes mirror the JSON being deserialized.
 */
using BelreVo.Interop.DataService;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.OutlookMain.Interfaces;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;

namespace BelreVo.TaskPane.Panes.OutlookMain.Utilities
{
    internal class NounGrammarClassification : INounGrammarClassification
    {
        public char Token { get; set; }
        public string MatchRegex { get; set; }
        public string WordSet { get; set; }
        public bool ForceLowercase { get; set; }
    }

    internal class NounGrammarRules : INounGrammarRules
    {
        public IList<char> EvaluationOrder { get; set; }
        public IDictionary<char, INounGrammarClassification> Classes { get; set; }
        public string ProperNounRegex { get; set; }
    }

    internal class NaturalLanguageReference : INaturalLanguageReference
    {
        /// <summary>
        /// Incremented by each cached fetch and decremented by each release; at zero the factory
        /// evicts the entry.
        /// </summary>
        public int ReferenceCount;

        public string Code { get; set; }

        public string TickerRegex { get; set; }

        public ISet<string> NonTickerWordSets { get; set; }
        public string WordRegex { get; set; }
        public string InitialRegex { get; set; }
        public string ParenthesesRegex { get; set; }
        public IDictionary<string, ISet<string>> WordSets { get; set; }
        public INounGrammarRules NounGrammarRules { get; set; }
    }

    public class NaturalLanguageReferenceFactory
    {
        /// <summary>
        /// Indexed by the Language value, so the order must match the enum; the trailing null lines
        /// up with NumberOfLanguages, which FetchLanguageReference rejects before indexing.
        /// </summary>
        private static readonly string[] LanguageCodes =
        {
            "en_gb",
            null
        };

        public enum Language
        {
            English,

            NumberOfLanguages
        }

        #pragma warning disable CA1034 // Nested types should not be visible
        internal class NounGrammarConfig
        {
            public IList<char> EvaluationOrder { get; set; }

            public IDictionary<char, NounGrammarClassification> Classes { get; set; }

            public string ProperNounRegex { get; set; }
        }
    
        internal class LanguageIndependentConfig
        {
            public string TickerRegex { get; set; }

            public List<string> NonTickerWordSets { get; set; }

            public string WordRegex { get; set; }
            public string InitialRegex { get; set; }
            public string ParenthesesRegex { get; set; }

            public Dictionary<string, List<string>> WordSets { get; set; }

            public NounGrammarConfig NounGrammar { get; set; }
            public string ProperNounRegex { get; set; }
        }
        #pragma warning restore CA1034

        internal class LanguageSpecificConfig
        {
            public Dictionary<string, List<string>> WordSets { get; set; }
        }

        private static Dictionary<string, NaturalLanguageReference> _cache = null;
        private const Language DefaultLanguage = Language.English;
        private const string FileServiceName = "WorkstationFiles";

        private const string LanguageIndependentResourceFileLocation = "sidebar/outlook/parsing/config.js";
        /// <summary>
        /// {0} receives the language code, giving sidebar/outlook/parsing/lang/en_gb/config.js for
        /// English.
        /// </summary>
        private const string LanguageSpecificResourceFileLocation = "sidebar/outlook/parsing/lang/{0}/config.js";

        public static INaturalLanguageReference FetchLanguageReference(Language language)
        {
            if (language == Language.NumberOfLanguages)
                return null;

            NaturalLanguageReference lr = null;
            var code = LanguageCodes[(int)language];

            // A cache hit returns the same instance with no service call.
            if (_cache != null && _cache.ContainsKey(code))
            {
                lr = _cache[code];
                lr.ReferenceCount++;
                return lr;
            }

            try
            {
                string resourceFile = LanguageIndependentResourceFileLocation;
                var executor = new ExecutorClass();
                IRequest request = executor.CreateRequest( FileServiceName, resourceFile );
                IResponse response = executor.Execute(request);

                // A failed request returns null before anything is cached, so the next call
                // retries the download.
                if (!response.RequestSucceeded())
                {
                    TPLogger.Error($"Language file request failed for language independent file :{response.StatusText}(Status code: {response.StatusCode})");
                    return null;
                }

                LanguageIndependentConfig languageIndependentConfig = JsonConvert.DeserializeObject<LanguageIndependentConfig>(response.DataAsString);

                resourceFile = string.Format(LanguageSpecificResourceFileLocation, code);
                request = executor.CreateRequest(FileServiceName, resourceFile);
                response = executor.Execute(request);

                if (!response.RequestSucceeded())
                {
                    TPLogger.Error($"Language file request failed for {code} :{response.StatusText}(Status code: {response.StatusCode})");
                    return null;
                }

                LanguageSpecificConfig languageSpecificConfig = JsonConvert.DeserializeObject<LanguageSpecificConfig>(response.DataAsString);

                // Combine language-independent and language-dependent word sets
                // into a single object delivered to the parsing logic
                Dictionary<string, ISet<string>> combinedWordSets = new Dictionary<string, ISet<string>>();
                if (languageIndependentConfig.WordSets != null)
                {
                    foreach (var word in languageIndependentConfig.WordSets)
                    {
                        // HashSet drops duplicate words within a set; a set name present in both
                        // files makes Add throw, which the catch below logs, so no reference is
                        // built or cached.
                        combinedWordSets.Add(word.Key, new HashSet<string>(word.Value));
                    }
                }
                if (languageSpecificConfig.WordSets != null)
                {
                    foreach (var word in languageSpecificConfig.WordSets)
                    {
                        combinedWordSets.Add(word.Key, new HashSet<string>(word.Value));
                    }
                }

                NounGrammarRules nounGrammarRules = null;
                // Without a NounGrammar section NounGrammarRules stays null, which makes
                // EnglishNounIdentifier.Process return null while the ticker data is still
                // delivered.
                if (languageIndependentConfig.NounGrammar != null)
                {
                    nounGrammarRules = new NounGrammarRules
                    {
                        Classes = new Dictionary<char, INounGrammarClassification>(),
                        EvaluationOrder = new List<char>(languageIndependentConfig.NounGrammar.EvaluationOrder),
                        ProperNounRegex = languageIndependentConfig.NounGrammar.ProperNounRegex
                    };

                    foreach (var entry in languageIndependentConfig.NounGrammar.Classes)
                    {
                        // Copies entries into an interface-typed dictionary, because the
                        // deserialized one is typed on the concrete class.
                        nounGrammarRules.Classes.Add(entry.Key, entry.Value);
                    }
                }
                
                // A null NonTickerWordSets makes the HashSet constructor throw, which also ends in
                // the catch with a null result.
                lr = new NaturalLanguageReference
                {
                    Code = code,
                    TickerRegex = languageIndependentConfig.TickerRegex,
                    NonTickerWordSets = new HashSet<string>(languageIndependentConfig.NonTickerWordSets),
                    WordRegex = languageIndependentConfig.WordRegex,
                    InitialRegex = languageIndependentConfig.InitialRegex,
                    ParenthesesRegex = languageIndependentConfig.ParenthesesRegex,
                    NounGrammarRules = nounGrammarRules,
                    WordSets = combinedWordSets
                };
            }
            catch ( Exception ex )
            {
                // Any exception from the requests, JSON parsing or merge lands here and leaves lr
                // null.
                TPLogger.Error( "Error parsing on-line resource, received through Workstation File Service, for knowledge-base urls . The exception message: " + ex.Message );
            }

            // Only a fully built reference is cached, starting at one outstanding reference for
            // this caller.
            if (lr != null)
            {
                if (_cache == null)
                {
                    _cache = new Dictionary<string, NaturalLanguageReference>();
                }

                _cache.Add(code, lr);
                lr.ReferenceCount = 1;
            }

            return lr;
        }

        public static INaturalLanguageReference FetchLanguageReference()
        {
            return FetchLanguageReference(DefaultLanguage);
        }

        /// <summary>
        /// Ignores null, other implementations and evicted objects whose count is zero; otherwise
        /// decrements and removes the code from the cache at zero. Two fetches give a count of 2:
        /// the first release leaves 1, the second evicts, and holders can still use the object
        /// afterwards.
        /// </summary>
        public static void ReleaseLanguageReference(INaturalLanguageReference languageReference)
        {
            if (languageReference == null)
                return;

            if (!(languageReference is NaturalLanguageReference lrContainer))
                return;

            if (lrContainer.ReferenceCount <= 0)
                return;

            lrContainer.ReferenceCount--;

            if (lrContainer.ReferenceCount == 0)
            {
                _cache.Remove(lrContainer.Code);
            }
        }
    }
}
