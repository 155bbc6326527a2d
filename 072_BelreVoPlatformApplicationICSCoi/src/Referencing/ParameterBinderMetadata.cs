using System.ComponentModel.Composition;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Application.Parameters;
using NotNullAttribute = JetBrains.Annotations.NotNullAttribute;
using CanBeNullAttribute = JetBrains.Annotations.CanBeNullAttribute;


namespace BelreVo.Platform.Application.ICS.Coi.Referencing
{
    /// <summary>
    /// Provides extension methods for parameter binder metadata.
    /// </summary>
    public static class ParameterBinderMetadata
    {
        /// <summary>
        /// Gets the parameter descriptor for data exposed by a
        /// <see cref="IParameterBinderMetadata" />.
        /// </summary>
        /// <param name="this">The input parameter.</param>
        /// <returns>A descriptor for the data type.</returns>
        [NotNull]
        [Pure]
        public static ApplicationParameterDescriptor GetParameterDescriptor(this IParameterBinderMetadata @this)
        {
            Contract.Requires(@this != null);
            // The descriptor is looked up from ParameterType alone, so binders that declare the
            // same type get the same descriptor.
            return ApplicationParameterFactory.GetDescriptor(@this.ParameterType);
        }
    }
}
