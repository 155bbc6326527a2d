namespace BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions
{
    /// <summary>
    /// Immutable grouping data for an option: affinity flags, category, label and sort order.
    /// </summary>
    public class ConfigurationOptionClassificationDescriptor {

        /// <summary>
        /// The ordinal defaults to 0, the same as Unclassified.
        /// </summary>
        public ConfigurationOptionClassificationDescriptor(ConfigurationOptionAffinities affinities, string categoryName, string displayLabel, int ordinal = 0) {
            System.Diagnostics.Contracts.Contract.Requires(categoryName != null);
            System.Diagnostics.Contracts.Contract.Requires(displayLabel != null);

            _displayLabel = displayLabel;
            _categoryName = categoryName;
            _affinities = affinities;
            _ordinal = ordinal;
        }

        /// <summary>
        /// Create a new <see cref="ConfigurationOptionClassificationDescriptor"/>
        /// </summary>
        /// <param name="affinities">The classification of the new descriptor</param>
        /// <param name="categoryName">Descriptor category name, if not specified, the category name of source descriptor is used</param>
        /// <param name="displayLabel">Descriptor display label, if not specified, the display label of the source descriptor is used</param>
        /// <param name="ordinal">Descriptor ordinal, if not specified, the ordinal of the source descriptor is used</param>
        public ConfigurationOptionClassificationDescriptor With(ConfigurationOptionAffinities? affinities = null, string categoryName = null, string displayLabel = null, int? ordinal = null) {
            // Only null arguments keep the source value. An empty string still replaces the
            // category or the label.
            return new ConfigurationOptionClassificationDescriptor(
                affinities ?? _affinities,
                categoryName ?? _categoryName,
                displayLabel ?? _displayLabel,
                ordinal ?? _ordinal);
        }

        /// <summary>
        /// Default value for not classified
        /// </summary>
        public static readonly ConfigurationOptionClassificationDescriptor Unclassified = new ConfigurationOptionClassificationDescriptor(ConfigurationOptionAffinities.None, "<Unclassified>", string.Empty, 0);

        public string CategoryName {
            get {
                return _categoryName;
            }
        }

        public string DisplayLabel {
            get {
                return _displayLabel;
            }
        }

        public ConfigurationOptionAffinities Affinities {
            get {
                return _affinities;
            }
        }

        public int Ordinal {
            get {
                return _ordinal;
            }
        }

        #region Fields

        private readonly string _categoryName;
        private readonly string _displayLabel;
        private readonly ConfigurationOptionAffinities _affinities;
        private readonly int _ordinal;
        #endregion Fields
    }
}
