using System;
using System.Collections.Generic;
using System.ComponentModel.Composition;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.General.FetcherCache;
using BelreVo.Platform.Application.ICS.Model.FormulaMetadata.Serialization;
using BelreVo.Platform.Application.ICS.Service;
using Newtonsoft.Json.Linq;
using BelreVo.Platform.Application.ICS.Core.Logging;

namespace BelreVo.Platform.Application.ICS.Model.FormulaMetadata
{
    /// <summary>
    /// a dao for retrieving formula metadata from the ics service
    /// </summary>
    public class FormulaMetadataDao : IFetchDao<FormulaDescriptor, FormulaMetadata>
    {
        /// <summary>
        /// The service protocol
        /// </summary>
        IServiceProtocol<FetchFormulaMetadataResponse> _fetchFormulaMetadataProtocol;

        /// <summary>
        /// The formula metadata parsing functions this class supports
        /// A lazy wrapped static property that is lazy loaded. This thread safe approach is preferred by Microsoft
        /// </summary>
        private static readonly System.Lazy<Dictionary<string, MetaDataParsingFunction>> _compatibleParsingFunctions
            = new System.Lazy<Dictionary<string, MetaDataParsingFunction>>(() => InitParsingDict());

        /// <summary>
        /// A delegate definition
        /// </summary>
        /// <param name="formulas">the requested formulas</param>
        /// <param name="jObject">the parsed service response</param>
        /// <returns>the metadata keyed by formula</returns>
        private delegate IDictionary<FormulaDescriptor, FormulaMetadata> MetaDataParsingFunction(IEnumerable<FormulaDescriptor> formulas, JObject jObject);

        /// <summary>
        /// The Import constructor. Caches, and caching plugins directly import this class.
        /// </summary>
        /// <param name="fetchFormulaMetadataProtocol">the fetch series metadata protocol, MUST NOT BE null</param>
        [ImportingConstructor]
        public FormulaMetadataDao(IServiceProtocol<FetchFormulaMetadataResponse> fetchFormulaMetadataProtocol)
        {
            // The protocol is kept for every later fetch; it is required to be non-null.
            Contract.Requires(fetchFormulaMetadataProtocol != null);
            _fetchFormulaMetadataProtocol = fetchFormulaMetadataProtocol;
        }

        /// <summary>
        /// Loads up a dictionary for compatible parsing functions.
        /// </summary>
        /// <returns>A dictionary</returns>
        private static Dictionary<string, MetaDataParsingFunction> InitParsingDict()
        {
            // Keys are protocol version strings as read from the VERSION property of a reply. A
            // version found here is parsed; any other version makes DoFetches throw.
            Dictionary<string, MetaDataParsingFunction> funcsDict = new Dictionary<string, MetaDataParsingFunction>
            {
                {
                    "001.000",
                    (formulas, jObject) => new Dictionary<FormulaDescriptor, FormulaMetadata>()
                },
                {
                    FetchFormulaMetadataResponse.CurrentVersion,
                    (formulas, jObject) =>
                    {
                        // Keys are rebuilt from the reply's descriptors, so they match request
                        // keys only through FormulaDescriptor's value equality. ToDictionary
                        // throws if the reply repeats a descriptor.
                        return jObject
                        .ToObject<FormulasMetadataResponseProtocolSerializationProxy>()
                        .Formulas
                        .ToDictionary(
                            formulaMetadataResposeItem => FormulaDescriptor.CreateFormulaDescriptorFromSerializationProxy(
                                formulaMetadataResposeItem.FormulaDescriptor),
                                formulaMetadataResposeItem =>
                                    new FormulaMetadata(
                                    formulaMetadataResposeItem.FormulaDescriptor.FqlFormula,
                                    formulaMetadataResposeItem.TranformedFormula,
                                    formulaMetadataResposeItem.RelativeBaseFormula,
                                    formulaMetadataResposeItem.BaseFormulaContainsPlotMode));
                    }

                }
            };
            return funcsDict;
        }

        /// <summary>
        /// The compatible parsing functions this dao supports.
        /// Build 3 requires the ability to do forward reading as servers may be on different versions of metadata
        /// </summary>
        private static Dictionary<string, MetaDataParsingFunction> CompatibleParsingFunctions => _compatibleParsingFunctions.Value;
        
        /// <summary>
        /// Implements IDao DoFetch using the web service
        /// </summary>
        /// <param name="formula">the formula, MUST NOT BE null, MUST NOT BE EMPTY</param>
        /// <returns>a formula metadata</returns>
        public FormulaMetadata DoFetch(FormulaDescriptor formula)
        {
            if (formula == null)
            {
                // Null is refused up front; Contract.Requires is not used here.
                throw new ArgumentNullException(nameof(formula));
            }
            // The indexer throws KeyNotFoundException if the reply holds no entry for this
            // formula, such as on service failure or version 001.000.
            return DoFetches(new List<FormulaDescriptor>{formula})[formula];

        }

        /// <summary>
        /// Implements IGroupDao DoFetches for a list of formulas
        /// </summary>
        /// <param name="formulas">the list of formulas, CANNOT be null. CAN be empty</param>
        /// <returns>An IDictionary of key => value</returns>
        public IDictionary<FormulaDescriptor, FormulaMetadata> DoFetches(IEnumerable<FormulaDescriptor> formulas)
        {
            IDictionary<FormulaDescriptor,FormulaMetadata> formulaMetadataDictionary = new Dictionary<FormulaDescriptor, FormulaMetadata>();
            var requestFormulas = new List<FormulaDescriptor>();
            var noTransFormulas = new List<FormulaDescriptor>();

            // A null element throws here. The sequence is enumerated again later when passed to
            // the parsing function, so it should give the same items each time.
            foreach (var formula in formulas)
            {
                // Formulas are split by whether they carry any transformations; only those with
                // transformations go to the service.
                if (formula.SeriesTransformations.Transformations.Count > 0)
                {
                    requestFormulas.Add(formula);
                }
                else
                {
                    noTransFormulas.Add(formula);
                }
            }

            foreach (var formula in noTransFormulas)
            {
                // Build Formula Metadata without the service. The Service ignores no transformation formulas
                var md = new FormulaMetadata(formula.FqlFormula, formula.FqlFormula, formula.FqlFormula, false);
                // Add throws on duplicate descriptors, so callers must pass each formula at most
                // once.
                formulaMetadataDictionary.Add(formula, md);
            }
            // if statement prevents hitting the network when we have 0 work
            FetchFormulaMetadataResponse responsePostParsing = null;
            // An empty or transformation-free request never calls the service.
            if (requestFormulas.Count > 0)
            {
                var req = new FetchFormulaMetadataRequest(requestFormulas, FetchFormulaMetadataResponse.CurrentVersion);
                responsePostParsing = _fetchFormulaMetadataProtocol.Execute(req);

                // On any other status the response is not parsed, and only the local entries are
                // returned after logging.
                if (responsePostParsing.Status == IcsServiceStatus.Success)
                {
                    var jObject = JObject.Parse(responsePostParsing.Value);
                    // If the VERSION property is missing, val is null and the Type check throws a
                    // NullReferenceException, not a FormatException.
                    var val = jObject[FetchFormulaMetadataResponse.VersionPropertyName];
                    if (val.Type != JTokenType.String)
                    {
                        throw new FormatException("Bad JSON returned from Formula Metadata service. Version entry was not a string");
                    }
                    var jProtocolVersion = (string) val;
                    if (CompatibleParsingFunctions.ContainsKey(jProtocolVersion))
                    {
                        // The full original sequence is passed, not only requestFormulas.
                        var dictionary = CompatibleParsingFunctions[jProtocolVersion](formulas, jObject);
                        foreach (var pair in dictionary)
                        {
                            // Add throws if the reply returns a descriptor equal to one already
                            // built locally.
                            formulaMetadataDictionary.Add(pair.Key, pair.Value);
                        }
                        return formulaMetadataDictionary;
                    }
                    throw new FormatException("The ics service used an invalid parsing version");
                }
            }
            // if the service did not succeed, log its message
            if (responsePostParsing != null)
            {
                // Reached only when the call was made but did not succeed. No exception is raised,
                // so callers just see missing entries.
                AtlasLogger.Error("The formula metadata ICS service failed with message: " +
                                  responsePostParsing.Message);
            }
            return formulaMetadataDictionary;
        }
    }
}
