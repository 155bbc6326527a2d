using System.ComponentModel.Composition.Hosting;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Core
{
    /// <summary>
    /// Static utility class for performing convenience operations on the <see cref="CompositionContainer"/> class.
    /// </summary>
    public static class CompositionServices
    {
        /// <summary>
        /// Exports the specified service through the <paramref name="serviceProvider"/> by pulling an exported value
        /// from the CompositionContainer.  The exported value is then registered in the <paramref name="serviceProvider"/>.
        /// </summary>
        /// <typeparam name="T">the type of the service being exported</typeparam>
        /// <param name="this">the CompositionContainer being operated on</param>
        /// <param name="serviceProvider">the ServiceProvider that the service is being exported to</param>
        public static void ExportService<T>(this CompositionContainer @this, ServiceProvider serviceProvider)
        {
            Contract.Requires(@this != null);
            Contract.Requires(serviceProvider != null);

            // GetExportedValue throws unless exactly one export matches T, so a missing or
            // duplicated service fails here.
            serviceProvider.Register(@this.GetExportedValue<T>());
        }

        /// <summary>
        /// Exports the specified service through the <paramref name="serviceProvider"/> by pulling an exported value
        /// from the CompositionContainer.  The exported value is then registered in the <paramref name="serviceProvider"/>.
        /// </summary>
        /// <typeparam name="T">the type of the service being exported</typeparam>
        /// <param name="this">the CompositionContainer being operated on</param>
        /// <param name="serviceProvider">the ServiceProvider that the service is being exported to</param>
        /// <param name="contractName">the export contract name</param>
        public static void ExportService<T>(this CompositionContainer @this, ServiceProvider serviceProvider, string contractName)
        {
            Contract.Requires(@this != null);
            Contract.Requires(serviceProvider != null);

            // The contract name replaces the default type-based name, and exactly one export must
            // match it.
            serviceProvider.Register(@this.GetExportedValue<T>(contractName));
        }
    }
}
