namespace BelreVo.Platform.Application.ICS.Model.Property.Definition
{
    using System.Diagnostics.CodeAnalysis;
    using System.Diagnostics.Contracts;

    /// <summary>
    /// This class represnts a <see cref="CalculationSourceDefinition"/>.
    /// </summary>
    [ExcludeFromCodeCoverage]
    public class CalculationDefinition
    {
        /// <summary>
        /// Holds the calcalation id.
        /// </summary>
        private readonly string _id;

        /// <summary>
        /// Gets the calculation id.
        /// </summary>
        public string Id
        {
            get { return _id; }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="CalculationDefinition"/> class.
        /// </summary>
        /// <param name="id">The calcutation ID.</param>
        public CalculationDefinition(string id)
        {
            // The id must not be empty. This class does not override equality, so instances are
            // compared by reference wherever they are compared.
            Contract.Requires(!string.IsNullOrEmpty(id));

            _id = id;
        }
    }
}
