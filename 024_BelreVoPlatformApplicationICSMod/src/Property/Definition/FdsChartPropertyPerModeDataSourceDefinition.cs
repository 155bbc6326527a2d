namespace BelreVo.Platform.Application.ICS.Model.Property.Definition
{
    using System;
    using System.Collections.Generic;
    using System.Diagnostics.CodeAnalysis;
    using System.Diagnostics.Contracts;
    using System.Linq;

    /// <summary>
    /// The class holds the definition for a <see cref="FdsChartPropertyDefinition"/> depending on the mode.
    /// This allows <see cref="FdsChartPropertyDefinition"/>s to be defined differently in EndOfDay and intraday mode.
    /// </summary>
    [ExcludeFromCodeCoverage]
    public class FdsChartPropertyPerModeDataSourceDefinition : IEquatable<FdsChartPropertyPerModeDataSourceDefinition>
    {
        /// <summary>
        /// Holds the definition of how to determine the inital given value.
        /// </summary>
        private readonly IInitialSourceDefinition _initialDefinition;

        /// <summary>
        /// Holds the optional stitching definition.
        /// </summary>
        private readonly CalculationSourceDefinition _calculationDefnition;

        /// <summary>
        /// Holds the variable mapping between default and property value variables.
        /// </summary>
        private readonly IDictionary<string, string> _variablesMapping;

        /// <summary>
        /// Gets a value indicating the <see cref="IInitialSourceDefinition"/>.
        /// </summary>
        public IInitialSourceDefinition InitialDefinition
        {
            // The initial definition is never null, as the constructor requires.
            get { return _initialDefinition; }
        }

        /// <summary>
        /// Gets a value indicating the <see cref="CalculationSourceDefinition"/>.
        /// </summary>
        public CalculationSourceDefinition CalculationDefinition
        {
            get { return _calculationDefnition; }
        }

        /// <summary>
        /// Gets the variable mapping between default and property value variables. 
        /// </summary>
        /// <param name="key">This is the default variable which needs to be mapped to a new variable.</param>
        /// <param name="value">The new variable to be used, or absent if no such mapping has been defined.</param>
        /// <returns>True, if the variable mapping exists.</returns>
        public bool TryGetVariableMapping(string key, out string value)
        {
            // Never throws on a missing key, because the mapping is always at least an empty
            // dictionary.
            return _variablesMapping.TryGetValue(key, out value);
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="FdsChartPropertyPerModeDataSourceDefinition"/> class.
        /// </summary>
        /// <param name="initialDefinition">The initial definition of how the inital value should be determined.</param>
        /// <param name="calculationDefinition">The optional stitching definition.</param>
        /// <param name="variablesMapping">The optional variable mapping between default and property value variables.</param>
        public FdsChartPropertyPerModeDataSourceDefinition(
            IInitialSourceDefinition initialDefinition,
            CalculationSourceDefinition calculationDefinition,
            IDictionary<string, string> variablesMapping)
        {
            // A null mapping is stored as an empty dictionary, so the class never has to check for
            // null later.
            Contract.Requires(initialDefinition != null);

            _initialDefinition = initialDefinition;
            _calculationDefnition = calculationDefinition;
            // A dictionary passed in is stored, not copied, so later changes by the caller show
            // through.
            _variablesMapping = variablesMapping ?? new Dictionary<string, string>();
        }

        /// <summary>
        /// Creates a new enriched copy of the <see cref="FdsChartPropertyPerModeDataSourceDefinition"/>.
        /// </summary>
        /// <param name="backedDefinition">The new initial definition, or absent.</param>
        /// <param name="stitchingDefinition">The new stitching definition, or absent.</param>
        /// <param name="variableMapping">The new collection of variable mappings between default and property value variables.</param>
        /// <returns>The new enriched instance.</returns>
        public FdsChartPropertyPerModeDataSourceDefinition With(
            IInitialSourceDefinition backedDefinition = null,
            CalculationSourceDefinition stitchingDefinition = null,
            IDictionary<string, string> variableMapping = null)
        {
            // A null argument keeps the current value, so the stitching definition cannot be
            // removed through With.
            return new FdsChartPropertyPerModeDataSourceDefinition(
                backedDefinition ?? _initialDefinition, 
                stitchingDefinition ?? _calculationDefnition, 
                variableMapping ?? _variablesMapping);
        }

        /// <summary>Determines if this object is equal to another object.</summary>
        /// <param name="obj">The object to compare this object to.</param>
        /// <returns>True, if the objects are equal, false otherwise.</returns>
        public override bool Equals(object obj)
        {
            if (obj == null)
            {
                return false;
            }

            return this.Equals(obj as FdsChartPropertyPerModeDataSourceDefinition);
        }

        /// <summary>Returns a possible not unique hash code for the object.</summary>
        /// <returns>Possible not unique hash code.</returns>
        public override int GetHashCode()
        {
            // The pairs are combined with XOR only, so the hash does not depend on the enumeration
            // order of the dictionary.
            int hash = _variablesMapping.Count.GetHashCode();

            hash = _variablesMapping.Aggregate(
                hash * 17, 
                (h, kv) =>
                    {
                        return h ^ kv.GetHashCode();
                    });

            if (_initialDefinition != null)
            {
                hash = hash * 17 ^ _initialDefinition.GetHashCode();
            }

            if (_calculationDefnition != null)
            {
                hash = hash * 17 ^ _calculationDefnition.GetHashCode();
            }

            return hash;
        }

        /// <summary>Determines if this object is equal to another object of the same type.</summary>
        /// <param name="other">The other object.</param>
        /// <returns>True, if the object are equal, false otherwise.</returns>
        public bool Equals(FdsChartPropertyPerModeDataSourceDefinition other)
        {
            if (other == null)
            {
                return false;
            }

            // Equal counts combined with no missing pair make the two mappings the same set;
            // comparing counts first also rejects extra entries on the other side.
            return
                 _variablesMapping.Count == other._variablesMapping.Count && 
                _initialDefinition.Equals(other._initialDefinition) && 
                _calculationDefnition == other._calculationDefnition &&
                !_variablesMapping.Except(other._variablesMapping).Any();
        }

        /// <summary>Determines if two FdsChartPropertyPerModeDataSourceDefinition are equal.</summary>
        /// <param name="lhs">The left hand side of the equation.</param>
        /// <param name="rhs">The right hand side of the equation.</param>
        /// <returns>True if the objects are equal, false otherwise.</returns>
        public static bool operator ==(FdsChartPropertyPerModeDataSourceDefinition lhs, FdsChartPropertyPerModeDataSourceDefinition rhs)
        {
            // object.Equals handles nulls before the typed Equals is reached.
            return object.Equals(lhs, rhs);
        }

        /// <summary>Determines if two FdsChartPropertyPerModeDataSourceDefinition are not equal.</summary>
        /// <param name="lhs">The left hand side of the equation.</param>
        /// <param name="rhs">The right hand side of the equation.</param>
        /// <returns>True if the objects are not equal, false otherwise.</returns>
        public static bool operator !=(FdsChartPropertyPerModeDataSourceDefinition lhs, FdsChartPropertyPerModeDataSourceDefinition rhs)
        {
            return !object.Equals(lhs, rhs);
        }
    }
}
