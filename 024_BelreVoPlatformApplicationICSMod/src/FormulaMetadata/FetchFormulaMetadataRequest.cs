using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Service;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Model.FormulaMetadata
{
    /// <summary>
    /// IcsService Request for the FetchFormulaMetadata ics service
    /// </summary>
    public class FetchFormulaMetadataRequest : IcsServiceRequest
    {
        /// <summary>
        /// the name of the ICS function
        /// </summary>
        private const string FunctionName = "GetFormulaMetadata";

        /// <summary>
        /// the version number of the metadata data contract for ICS
        /// </summary>
        private readonly string _versionNum;

        /// <summary>
        /// the prefix for the key-values available for request
        /// </summary>
        public const string FormulaPrefix = "FORMULA_";

        /// <summary>
        /// the formulas this request will be fetching
        /// </summary>
        private readonly IList<FormulaDescriptor> _formulas;

        public override string Function => FunctionName;

        public override IDictionary<string, string> Arguments
        {
            get
            {
                // Built fresh on every read, so each caller gets its own dictionary. Keys run
                // FORMULA_0, FORMULA_1, ... in list order, e.g. three formulas give
                // FORMULA_0..FORMULA_2 plus VERSION.
                IDictionary<string, string> args = new Dictionary<string, string>();
                var formulaPartitionedIndex = 0;

                for (var index = 0; index < _formulas.Count; index++)
                {
                    string key = $"{FormulaPrefix}{formulaPartitionedIndex}";
                    // Each value is the descriptor serialized as JSON.
                    args[key] = JsonConvert.SerializeObject(_formulas[index]);
                    formulaPartitionedIndex++;
                }

                // Add throws if the key already exists; VERSION cannot collide because every
                // formula key starts with FormulaPrefix.
                args.Add("VERSION", _versionNum);
                return args;
            }
        }

        /// <summary>
        /// public constructor
        /// </summary>
        /// <param name="formulas">the enumerable of formulas to fetch metadata for</param>
        /// <param name="versionNum">the version of the service contract</param>
        public FetchFormulaMetadataRequest(IEnumerable<FormulaDescriptor> formulas, string versionNum)
        {
            Contract.Requires(formulas != null);
            Contract.Requires(versionNum != null);
            // Copied to a list so later changes to the caller's sequence do not change the
            // request's arguments.
            _formulas = formulas.ToList();
            _versionNum = versionNum;
        }
    }
}
