namespace BelreVo.Platform.Application.ICS.Model.Property.Definition
{
    using System;
    using System.Diagnostics.CodeAnalysis;
    using System.Diagnostics.Contracts;

    /// <summary>
    /// This class models the a unique definition of a property.
    /// </summary>
    [ExcludeFromCodeCoverage]
    public class FdsChartPropertyDefinition : IEquatable<FdsChartPropertyDefinition>
    {
        /// <summary>
        /// Holds the name of the property BTW the property id.
        /// </summary>
        private readonly string _name;

        /// <summary>
        /// Holds the name of the property that appears in the property library GUI.
        /// </summary>
        private readonly string _displayName;

        /// <summary>
        /// Holds the result type of the property.
        /// </summary>
        private readonly FdsChartPropertyResultType _resultType;

        /// <summary>
        /// Holds the name of the stat used to display this property.
        /// Null if its not displayed.
        /// </summary>
        private readonly string _statName;

        /// <summary>
        /// Holds the formula of the stat. This is used to lookup the stat code based on the formula.
        /// This enables stats to be defined via an FQL formula as well as through stat codes.
        /// Null if its not displayed.
        /// </summary>
        private readonly string _statFormula;

        /// <summary>
        /// Holds a value indicating whether this property should appear in the libaray.
        /// </summary>
        private readonly bool _hideFromPropertyLibrary;

        /// <summary>
        /// Holds the property definition.
        /// </summary>
        private readonly FdsChartDataSourceDefinition _sourceDefinition;

        /// <summary>
        /// Gets the name of the property unique through a mapping process.
        /// </summary>
        public string Name
        {
            get { return _name; }
        }

        /// <summary>
        /// Gets the name of the property visible through the GUI
        /// </summary>
        public string DisplayName
        {
            get { return _displayName; }
        }

        /// <summary>
        /// Gets the <see cref="FdsChartPropertyResultType"/> indicating the result type of the property.
        /// </summary>
        public FdsChartPropertyResultType ResultType
        {
            get { return _resultType; }
        }

        /// <summary>
        /// Gets the name of the stat used to display this property.
        /// </summary>
        public string StatName
        {
            get { return _statName; }
        }

        /// <summary>
        /// Gets the formula used to look up the stat code.
        /// </summary>
        public string StatFormula
        {
            get { return _statFormula; }
        }

        /// <summary>
        /// Gets a value indicating whether this property should not be shown as option in the libaray.
        /// Thus the proprty can only be applied via configration.
        /// </summary>
        public bool HideFromPropertyLibrary
        {
            get { return _hideFromPropertyLibrary; }
        }

        /// <summary>
        /// Gets a value indicating the <see cref="FdsChartDataSourceDefinition"/>, holding definitions for the property on each mode.
        /// </summary>
        public FdsChartDataSourceDefinition SourceDefinition
        {
            get { return _sourceDefinition; }
        }

        /// <summary>
        /// Initializes a new instance of <see cref="FdsChartPropertyDefinition"/>.
        /// </summary>
        /// <param name="name">The name of the property BTW the id of the property.</param>
        /// <param name="resultType">The result type of the property.</param>
        /// <param name="sourceDefinition">The property source definition with definitions for each mode.</param>
        /// <param name="displayName">The name of the property that is seen in the GUI, or empty.</param>
        /// <param name="statName">The name of the stat, or empty, if the property should not be displayed.</param>
        /// <param name="statFormula">The formula used to look up the stat code for the stat. If this is empty and <paramref name="statName"/> is not, the <see cref="FdsChartDataSourceDefinition"/> is used.</param>
        /// <param name="hideFromPropertyLibrary">True, if the property should be hidden from the property librray.</param>
        public FdsChartPropertyDefinition(string name, FdsChartPropertyResultType resultType, FdsChartDataSourceDefinition sourceDefinition, string displayName = "", string statName = "", string statFormula = "", bool hideFromPropertyLibrary = false)
        {
            // The name is the identity of the property, so it must not be empty; the other texts
            // may be empty but never null, since hashing calls GetHashCode on them.
            Contract.Requires(!string.IsNullOrEmpty(name));
            Contract.Requires(sourceDefinition != null);
            Contract.Requires(displayName != null);
            Contract.Requires(statName != null);
            Contract.Requires(statFormula != null);


            _name = name;
            _resultType = resultType;
            _sourceDefinition = sourceDefinition;
            _statName = statName;
            _statFormula = statFormula;
            // An empty display name falls back to the name, so DisplayName is never empty.
            if (string.IsNullOrEmpty(displayName))
            {
                displayName = _name;
            }

            _displayName = displayName;
            // A stat with no formula takes its formula from the end of day initial definition.
            // This requires EndOfDayDefinition to be set whenever a stat name is given without a
            // formula.
            if (string.IsNullOrEmpty(_statFormula) && !string.IsNullOrEmpty(_statName)) {
                _statFormula = sourceDefinition.EndOfDayDefinition.InitialDefinition.Formula;
            }

            _hideFromPropertyLibrary = hideFromPropertyLibrary;
        }

        /// <summary>
        /// Returns a new instance of the container enriched with the provided values.
        /// </summary>
        /// <param name="name">The name of this property.</param>
        /// <param name="displayName">The name of the property on the GUI.</param>
        /// <param name="resultType">The <see cref="FdsChartPropertyResultType"/> of this property.</param>
        /// <param name="sourceDefinition">The <see cref="FdsChartDataSourceDefinition"/> for this property.</param>
        /// <param name="statName">The name of the corresponding FDS chart stat.</param>
        /// <param name="statFormula">The formula for this stat.</param>
        /// <param name="hideFromPropertyLibrary">True, if the property is not visible through the library.</param>
        /// <returns>The new instance.</returns>
        public FdsChartPropertyDefinition With(
            string name = null,
            string displayName = null,
            FdsChartPropertyResultType? resultType = null,
            FdsChartDataSourceDefinition sourceDefinition = null,
            string statName = null,
            string statFormula = null,
            bool? hideFromPropertyLibrary = null)
        {
            // The current values are passed back through the constructor, so the display name and
            // stat formula defaults are applied again to the copy.
            return new FdsChartPropertyDefinition(
                name ?? Name,
                resultType ?? ResultType,
                sourceDefinition ?? SourceDefinition,
                displayName ?? DisplayName,
                statName ?? StatName,
                statFormula ?? StatFormula,
                hideFromPropertyLibrary ?? HideFromPropertyLibrary);
        }

        /// <summary>
        /// Creates a new <see cref="FdsChartPropertyDefinition"/> instance from a previously defined formula.
        /// This is used to handle old import formats.
        /// </summary>
        /// <param name="name">The name of this property.</param>
        /// <param name="formula">The property formula, a fql formula or the plain text.</param>
        /// <param name="idType">The id type of this property.</param>
        /// <param name="resultType">The result type of this property.</param>
        /// <param name="customId">The id for any non formula property value.</param>
        /// <returns>The new instance.</returns>
        public static FdsChartPropertyDefinition CreateVersion1FdsChartPropertyDefinition(
            string name, 
            string formula, 
            FdsChartPropertyIdType idType, 
            FdsChartPropertyResultType resultType, 
            string customId)
        {
            IInitialSourceDefinition initDef;
            // An empty formula always becomes plain text, even when the id type claims a formula,
            // because FqlDefinition rejects an empty formula.
            if (idType == FdsChartPropertyIdType.NotAFormula || string.IsNullOrEmpty(formula))
            {
                initDef = new PlainTextDefinition(formula);
                idType = FdsChartPropertyIdType.NotAFormula;
            }
            else
            {
                // TimeSpan.MaxValue is used as the cache time for formulas from the old format.
                initDef = new FqlDefinition(formula, TimeSpan.MaxValue);
            }

            // The same per mode definition serves both end of day and intraday, so both modes
            // behave alike.
            FdsChartPropertyPerModeDataSourceDefinition modeDef =
                new FdsChartPropertyPerModeDataSourceDefinition(initDef, null, null);
            return new FdsChartPropertyDefinition(
                name,
                resultType,
                new FdsChartDataSourceDefinition(idType, customId, modeDef, modeDef));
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

            return this.Equals(obj as FdsChartPropertyDefinition);
        }

        /// <summary>Returns a possible not unique hash code for the object.</summary>
        /// <returns>Possible not unique hash code.</returns>
        public override int GetHashCode()
        {
            // The hash folds in every field compared by Equals, so equal definitions hash alike.
            // For example, with hashes a and b the first step is a * 17 ^ b, and overflow simply
            // wraps.
            return (((((_name.GetHashCode() * 17 ^ _displayName.GetHashCode()) * 17 ^ _resultType.GetHashCode()) * 17 ^ _statName.GetHashCode()) * 17 ^ _statFormula.GetHashCode()) * 17 ^ _hideFromPropertyLibrary.GetHashCode()) * 17 ^ _sourceDefinition.GetHashCode();
        }

        /// <summary>Determines if this object is equal to another object of the same type.</summary>
        /// <param name="other">The other object.</param>
        /// <returns>True, if the object are equal, false otherwise.</returns>
        public bool Equals(FdsChartPropertyDefinition other)
        {
            if (other == null)
            {
                return false;
            }

            // The source definition is compared by value, so two separately built but equal
            // sources match.
            return _name == other._name && _displayName == other._displayName &&
                _resultType == other._resultType && _statName == other._statName &&
                _statFormula == other._statFormula && _hideFromPropertyLibrary == other._hideFromPropertyLibrary &&
                _sourceDefinition.Equals(other._sourceDefinition);
        }
    }
}
