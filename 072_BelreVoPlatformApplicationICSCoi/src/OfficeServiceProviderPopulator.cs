using System.Diagnostics.Contracts;
using System.Linq;
using System.ComponentModel.Composition;
using System.ComponentModel.Composition.Hosting;
using System.ComponentModel.Composition.Primitives;
using BelreVo.Interop.CoiDirector;
using BelreVo.Platform.Application.ICS.Application;
using BelreVo.Platform.Application.ICS.Coi.Referencing;
using BelreVo.Platform.Application.ICS.Core;
using NotNullAttribute = JetBrains.Annotations.NotNullAttribute;
using CanBeNullAttribute = JetBrains.Annotations.CanBeNullAttribute;


namespace BelreVo.Platform.Application.ICS.Coi
{
    /// <summary>
    /// Populates a ServiceProvider with MEF services.
    /// </summary>
    internal class OfficeServiceProviderPopulator : ServiceProviderPopulator
    {
        /// <summary>
        /// Reference to the COM object exposing the services exposed by the host.
        /// </summary>
        private readonly ICoiDirectorInternal _coiDirector;

        /// <summary>
        /// Initializes a new instance of the <see cref="OfficeServiceProviderPopulator" /> class.
        /// </summary>
        /// <param name="timer">The timer.</param>
        /// <param name="coiDirector">The COI director.</param>
        public OfficeServiceProviderPopulator(IStartupTimer timer,
                                              [NotNull] ICoiDirectorInternal coiDirector)
            : base(timer: timer)
        {
            // Required because ComposeInitialServices exports this instance into the container,
            // and a null export would fail or mislead importers.
            Contract.Requires(coiDirector != null);

            _coiDirector = coiDirector;
        }

        /// <summary>
        /// Populates a service container with the UI services used by the application.
        /// </summary>
        /// <param name="uiServiceProvider">The target service provider.</param>
        /// <param name="container">The composition container from which to populate services.</param>
        protected override void PopulateUIServices(ServiceProvider uiServiceProvider, CompositionContainer container)
        {
            base.PopulateUIServices(uiServiceProvider: uiServiceProvider, container: container);
            // ReferenceEngine is added after the base UI services, so it is resolved from a
            // container that already has them.
            container.ExportService<ReferenceEngine>(serviceProvider: uiServiceProvider);
        }

        /// <summary>
        /// Creates the MEF catalog for UI assemblies.
        /// </summary>
        /// <returns>The catalog of UI composable parts.</returns>
        protected override ComposablePartCatalog CreateCatalog()
        {
            Contract.Ensures(Contract.Result<ComposablePartCatalog>() != null);
            ComposablePartCatalog baseCatalog = base.CreateCatalog();
            // The base catalog is primary. The assembly that holds IcsCoiApplication is the
            // secondary catalog, so its parts supplement the base parts rather than displacing
            // them.
            return new ShadowCatalog(baseCatalog: new OptimizedAssemblyCatalog(assembly: typeof(IcsCoiApplication).Assembly),
                                     catalog: baseCatalog);
        }

        /// <summary>
        /// Composes and initializes initial services atop those populated by
        /// the populator.
        /// </summary>
        /// <param name="container">The composition container.</param>
        protected override void ComposeInitialServices(CompositionContainer container)
        {
            base.ComposeInitialServices(container: container);
            // Exports the host director as a composed value, so any part importing
            // ICoiDirectorInternal receives this instance.
            AttributedModelServices.ComposeExportedValue(container: container, exportedValue: _coiDirector);
        }
    }
}
