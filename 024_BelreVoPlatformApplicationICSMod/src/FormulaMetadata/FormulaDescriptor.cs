using System;
using System.Diagnostics.Contracts;
using System.IO;
using BelreVo.Platform.Application.ICS.Model.SeriesMathandTransforms;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.Platform.Application.ICS.Model.FormulaMetadata
{
    /// <summary>
    /// a Class for containing metadata about series
    /// </summary>
    public class FormulaDescriptor : IEquatable<FormulaDescriptor>
    {
        /// <summary>
        /// The FQL String for this statistic
        /// </summary>
        private readonly string _fqlFormula;

        /// <summary>
        /// The Series Transformations for this statistic
        /// </summary>
        private readonly IReadOnlySeriesTransformationsList _seriesTransformations;

        /// <summary>
        /// Getter for the FQL String
        /// </summary>
        public string FqlFormula => _fqlFormula;

        /// <summary>
        /// Getter for the Series Transformations
        /// </summary>
        public IReadOnlySeriesTransformationsList SeriesTransformations => _seriesTransformations;

        /// <summary>
        /// Constructor for an immutable series descriptor
        /// </summary>
        public FormulaDescriptor(IReadOnlySeriesTransformationsList transformations, string fqlString)
        {
            // Both values are kept as given, so equality and hashing later see exactly these
            // references.
            Contract.Requires(fqlString != null);
            Contract.Requires(transformations != null);
            _fqlFormula = fqlString;
            _seriesTransformations = transformations;
        }

        /// <summary>
        /// Given a serialization proxy, returns a formula descriptor
        /// </summary>
        /// <param name="sp">a serialization proxy, MUST NOT BE NULL</param>
        /// <returns>A FormulaDescriptor</returns>
        public static FormulaDescriptor CreateFormulaDescriptorFromSerializationProxy(FormulaDescriptorSerializationProxy sp)
        {
            // The proxy's transformations are wrapped in a new SeriesTransformationsList; the FQL
            // string is passed through unchanged.
            Contract.Requires(sp != null);
            FormulaDescriptor formulaDescriptor
                = new FormulaDescriptor(new SeriesTransformationsList(sp.SeriesTransformations), sp.FqlFormula);
            return formulaDescriptor;
        }

        /// <summary>
        /// Given a JSON string, creates a formula descriptor
        /// </summary>
        /// <param name="json">a JSON string, MUST NOT BE NULL</param>
        /// <returns>A FormulaDescriptor</returns>
        public static FormulaDescriptor CreateFormulaDescriptorFromJsonString(string json)
        {
            Contract.Requires(json != null);
            return
                CreateFormulaDescriptorFromJsonToken(JToken.Load(new JsonTextReader(new StringReader(json))));
        }

        /// <summary>
        /// Given a JSON token, creates a formula descriptor
        /// </summary>
        /// <param name="jToken">a JSON Token, MUST NOT BE NULL</param>
        /// <returns>A FormulaDescriptor</returns>
        public static FormulaDescriptor CreateFormulaDescriptorFromJsonToken(JToken jToken)
        {
            Contract.Requires(jToken != null);
            return
                CreateFormulaDescriptorFromSerializationProxy(jToken.ToObject<FormulaDescriptorSerializationProxy>());
        }

        /// <summary>
        /// returns a serialization proxy
        /// </summary>
        /// <returns>a FormulaDescriptorSerializationProxy</returns>
        public FormulaDescriptorSerializationProxy GetFormulaDescriptorSerializationProxy()
        {
            return new FormulaDescriptorSerializationProxy(
                _seriesTransformations,
                _fqlFormula);
        }

        /// <summary>
        /// an equals overload
        /// </summary>
        /// <param name="other">a FormulaDescriptor object</param>
        /// <returns>a boolean indicating equality</returns>
        public bool Equals(FormulaDescriptor other)
        {
            // Transformations are compared by their JSON form, not by reference, so two separately
            // built lists with the same content count as equal.
            if (other == null) return false;
            if (ReferenceEquals(this, other)) return true;
            return string.Equals(FqlFormula, other.FqlFormula) && 
                Equals(JsonConvert.SerializeObject(SeriesTransformations), JsonConvert.SerializeObject(other.SeriesTransformations));
        }

        /// <summary>
        /// an equals object overload
        /// </summary>
        /// <param name="obj">an object</param>
        /// <returns>a boolean indicating equality</returns>
        public override bool Equals(object obj)
        {
            if (obj == null) return false;
            if (ReferenceEquals(this, obj)) return true;
            // Exact type match is required, so a subclass instance is never equal to a base
            // instance.
            if (obj.GetType() != GetType()) return false;
            return Equals((FormulaDescriptor)obj);
        }

        /// <summary>
        /// A get hash code method
        /// </summary>
        /// <returns>an integer hash representing the object</returns>
        public override int GetHashCode()
        {
            // Serializing must give the same text as in Equals, or equal descriptors could hash
            // differently and break dictionary and cache lookups. The result is computed on every
            // call.
            string transformString = JsonConvert.SerializeObject(SeriesTransformations);
            // The usual 397 multiplier mixes the two hashes so that swapping field values changes
            // the result.
            return ((FqlFormula != null ? FqlFormula.GetHashCode() : 0) * 397) ^
                    (transformString != null ? transformString.GetHashCode() : 0);
        }
    }
}
