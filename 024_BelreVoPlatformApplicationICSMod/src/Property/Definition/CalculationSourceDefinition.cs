namespace BelreVo.Platform.Application.ICS.Model.Property.Definition
{
    using System;
    using System.Diagnostics.CodeAnalysis;
    using System.Diagnostics.Contracts;

    /// <summary>
    /// This class holds the information used to stitch from an initial value through intraday values.
    /// </summary>
    [ExcludeFromCodeCoverage]
    public class CalculationSourceDefinition : IEquatable<CalculationSourceDefinition>
    {
        /// <summary>
        /// Holds the optional initial value to be used. When no initial value is given, the current value must be retrieved via realtime.
        /// </summary>
        private readonly IInitialSourceDefinition _initialValueDefinition;

        /// <summary>
        /// Holds the <see cref="IntradayDefinition"/> indicating the intraday values.
        /// </summary>
        private readonly IntradayDefinition _intradayDefinition;

        /// <summary>
        /// Holds the <see cref="CalculationDefinition"/> describing the attached transformation to calculate this value.
        /// </summary>
        private readonly CalculationDefinition _transformation;

        /// <summary>
        /// Gets a value indicating the initial value to be used, may be null.
        /// </summary>
        public IInitialSourceDefinition InitialValueDefinition
        {
            get { return _initialValueDefinition; }
        }

        /// <summary>
        /// Gets a value indicating the <see cref="IntradayDefinition"/> indicating the intraday values.
        /// </summary>
        public IntradayDefinition IntradayDefinition
        {
            get { return _intradayDefinition; }
        }

        /// <summary>
        /// Gets a value indicating the transformation.
        /// </summary>
        public CalculationDefinition Transformation
        {
            get { return _transformation; }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="CalculationSourceDefinition"/> class.
        /// </summary>
        /// <param name="initialValueDefinition">The initial value.</param>
        /// <param name="intradayDefinition">The <see cref="IntradayDefinition"/> to be used.</param>
        /// <param name="transformation">The <see cref="CalculationDefinition"/> to be generated.</param>
        public CalculationSourceDefinition(
            IInitialSourceDefinition initialValueDefinition,
            IntradayDefinition intradayDefinition,
            CalculationDefinition transformation)
        {
            // The intraday part and the transformation are required; the initial value may be
            // null, in which case the current value comes from real time.
            Contract.Requires(intradayDefinition != null);
            Contract.Requires(transformation != null);

            _initialValueDefinition = initialValueDefinition;
            _intradayDefinition = intradayDefinition;
            _transformation = transformation;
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

            return this.Equals(obj as CalculationSourceDefinition);
        }

        /// <summary>Returns a possible not unique hash code for the object.</summary>
        /// <returns>Possible not unique hash code.</returns>
        public override int GetHashCode()
        {
            // Null parts are skipped when building the hash.
            int hash = _intradayDefinition.GetHashCode();

            if (_initialValueDefinition != null)
            {
                hash = hash * 17 ^ _initialValueDefinition.GetHashCode();
            }

            if (_transformation != null) {
                hash = hash * 17 ^ _transformation.GetHashCode();
            }

            return hash;
        }

        /// <summary>Determines if this object is equal to another object of the same type.</summary>
        /// <param name="other">The other object.</param>
        /// <returns>True, if the object are equal, false otherwise.</returns>
        public bool Equals(CalculationSourceDefinition other)
        {
            if (other == null)
            {
                return false;
            }

            // The initial value and the transformation are compared by reference, so only the very
            // same instances count as equal, while the intraday part is compared by value.
            return
                _intradayDefinition == other._intradayDefinition && 
                ReferenceEquals(_initialValueDefinition, other._initialValueDefinition) && 
                _intradayDefinition == other._intradayDefinition && 
                ReferenceEquals(_transformation, other._transformation);
        }

        /// <summary>Determines if two CalculationSourceDefinition are equal.</summary>
        /// <param name="lhs">The left hand side of the equation.</param>
        /// <param name="rhs">The right hand side of the equation.</param>
        /// <returns>True if the objects are equal, false otherwise.</returns>
        public static bool operator ==(CalculationSourceDefinition lhs, CalculationSourceDefinition rhs)
        {
            // object.Equals handles nulls before the typed Equals runs.
            return object.Equals(lhs, rhs);
        }

        /// <summary>Determines if two CalculationSourceDefinition are not equal.</summary>
        /// <param name="lhs">The left hand side of the equation.</param>
        /// <param name="rhs">The right hand side of the equation.</param>
        /// <returns>True if the objects are not equal, false otherwise.</returns>
        public static bool operator !=(CalculationSourceDefinition lhs, CalculationSourceDefinition rhs)
        {
            return !object.Equals(lhs, rhs);
        }
    }
}
