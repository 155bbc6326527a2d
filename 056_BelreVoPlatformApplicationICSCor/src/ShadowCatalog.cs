using System;
using System.Collections.Generic;
using System.ComponentModel.Composition.Hosting;
using System.ComponentModel.Composition.Primitives;
using System.Diagnostics.Contracts;
using System.Linq;

namespace BelreVo.Platform.Application.ICS.Core
{
    /// <summary>
    /// ComposablePartCatalog implementation that shadows a base ComposablePartCatalog with a new ComposablePartCatalog.
    /// </summary>
    public class ShadowCatalog : ComposablePartCatalog, INotifyComposablePartCatalogChanged
    {
        private readonly ComposablePartCatalog _baseCatalog;
        private readonly ComposablePartCatalog _catalog;

        /// <summary>
        /// This is here to suppress warnings, INotifyComposablePartCatalogChanged means we should intitialize these :(
        /// </summary>
        public event EventHandler<ComposablePartCatalogChangeEventArgs> Changing = (a, b) => { };
        /// <summary>
        /// This is here to suppress warnings, INotifyComposablePartCatalogChanged means we should intitialize these :(
        /// </summary>
        public event EventHandler<ComposablePartCatalogChangeEventArgs> Changed = (a, b) => { };
        
        /// <summary>
        /// Gets the part definitions that are contained in the catalog.
        /// </summary>
        public override IQueryable<ComposablePartDefinition> Parts
        {
            get
            {
                // Overlay parts come first, but both sets are always returned here; shadowing
                // happens only in GetExports.
                return _catalog.Parts.Concat(_baseCatalog.Parts);
            }
        }

        /// <summary>
        /// CTor
        /// </summary>
        /// <param name="catalog">new catalog that supersedes the base catalog</param>
        /// <param name="baseCatalog">original catalog that has parts included that may or may not be overridden by parts in the new catalog</param>
        public ShadowCatalog(ComposablePartCatalog catalog, ComposablePartCatalog baseCatalog)
        {
            Contract.Requires(catalog != null);
            Contract.Requires(baseCatalog != null);
            _catalog = catalog;
            _baseCatalog = baseCatalog;

            // Changes from either inner catalog are re-raised with this catalog as sender, so
            // containers built on it see them.
            AttachEvents(_catalog);
            AttachEvents(_baseCatalog);
        }

        /// <summary>
        /// Detaches from the inner catalogs' events and disposes the object
        /// </summary>
        /// <param name="disposing">true if caller should be the one to call Dispose(), all other values are meaningless but reserved for future use</param>
        protected override void Dispose(bool disposing)
        {
            // Detaching before the base dispose keeps the inner catalogs from holding a reference
            // to this instance or calling it after disposal; the inner catalogs themselves are not
            // disposed.
            DetachEvents(_catalog);
            DetachEvents(_baseCatalog);
            base.Dispose(disposing);
        }

        /// <summary>
        /// Returns the ExportDefinition objects and their associated ComposablePartDefinition for the given ImportDefinition.
        /// </summary>
        /// <param name="definition">The ImportDefinition object to match with ExportDefinition objects.</param>
        /// <returns>A enumerable collection containing a Tuple for each matched ExportDefinition and its associated ComposablePartDefinition.</returns>
        /// <remarks>To retrieve a list of all of the exports in the catalog, use GetExports(ContractBasedImportDefinition.ContractBasedImportDefinition).</remarks>
        public override IEnumerable<Tuple<ComposablePartDefinition, ExportDefinition>> GetExports(ImportDefinition definition)
        {
            IEnumerable<Tuple<ComposablePartDefinition, ExportDefinition>> catalogExports = _catalog.GetExports(definition);
            IEnumerable<Tuple<ComposablePartDefinition, ExportDefinition>> baseCatalogExports = _baseCatalog.GetExports(definition);

            // Collection imports see both catalogs, overlay first, so overridden parts remain
            // visible alongside their replacements.
            if (definition.Cardinality == ImportCardinality.ZeroOrMore)
            {
                return catalogExports.Concat(baseCatalogExports);
            }
            else if (catalogExports.Any())
            {
                return catalogExports;
            }
            else
            {
                return baseCatalogExports;
            }
        }

        /// <summary>
        /// Attach appropriate events to the inner catalogs
        /// </summary>
        private void AttachEvents(ComposablePartCatalog catalog)
        {
            // Catalogs that do not raise change notifications are simply not observed.
            var notifyingCatalog = catalog as INotifyComposablePartCatalogChanged;
            if (notifyingCatalog != null)
            {
                notifyingCatalog.Changing += OnInnerCatalogChanging;
                notifyingCatalog.Changed += OnInnerCatalogChanged;
            }
        }

        /// <summary>
        /// Detach appropriate events to the inner catalogs
        /// </summary>
        private void DetachEvents(ComposablePartCatalog catalog)
        {
            var notifyingCatalog = catalog as INotifyComposablePartCatalogChanged;
            if (notifyingCatalog != null)
            {
                notifyingCatalog.Changing -= OnInnerCatalogChanging;
                notifyingCatalog.Changed -= OnInnerCatalogChanged;
            }
        }

        /// <summary>
        /// Safely handle Changing event from inner catalog
        /// </summary>
        private void OnInnerCatalogChanging(object sender, ComposablePartCatalogChangeEventArgs e)
        {
            OnCatalogChanging(e);
        }

        /// <summary>
        /// Safely handle Changed event from inner catalog
        /// </summary>
        private void OnInnerCatalogChanged(object sender, ComposablePartCatalogChangeEventArgs e)
        {
            OnCatalogChanged(e);
        }

        /// <summary>
        /// Raises the Changing event.
        /// </summary>
        /// <param name="e">Arguments indicating the ComposablePartDefinition objects being added or removed.</param>
        protected virtual void OnCatalogChanging(ComposablePartCatalogChangeEventArgs e)
        {
            // The event is initialized with an empty handler, so this never throws for lack of
            // subscribers.
            Changing(this, e);
        }

        /// <summary>
        /// Raises the Changed event.
        /// </summary>
        /// <param name="e">Arguments indicating the ComposablePartDefinition objects that have been added or removed.</param>
        protected virtual void OnCatalogChanged(ComposablePartCatalogChangeEventArgs e)
        {
            Changed(this, e);
        }
    }
}
