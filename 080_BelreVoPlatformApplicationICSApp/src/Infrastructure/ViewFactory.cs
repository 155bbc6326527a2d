using System;
using System.Collections.Generic;
using System.ComponentModel.Composition;
using System.ComponentModel.Composition.Hosting;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Windows;
using System.Windows.Media;
using log4net;

namespace BelreVo.Platform.Application.ICS.Application.Infrastructure
{
    /// <summary>
    /// Builds views for view models from MEF exports tagged with ViewForAttribute, looking up each
    /// type by view context.
    /// </summary>
    public class ViewFactory : IViewFactory
    {
        /// <summary>
        /// Each request gets a fresh importer, and NonShared exports, so every created view is a
        /// new instance.
        /// </summary>
        [PartCreationPolicy(CreationPolicy.NonShared), Export(typeof(ViewExportImporter))]
        private class ViewExportImporter
        {
            /// <summary>
            /// - MUST bind to view's base visual class, in this case Visual.
            /// - Only classes which handle ViewMetadata can be exported, and they
            /// will always be accompanied with appropriate metadata.
            /// - This is a many-export, where use of an enumerable qualifier is
            /// required.
            /// </summary>
            [ImportMany(ViewForAttribute.ContractName, RequiredCreationPolicy = CreationPolicy.NonShared)]
            public IEnumerable<Lazy<Visual, IViewMetadata>> Exports { get; set; }
        }

        private static readonly ILog Log = LogManager.GetLogger(typeof(ViewFactory));

        /// <summary>
        /// The container to parse the MEF export of Views.
        /// </summary>
        private readonly CompositionContainer _container;

        /// <summary>
        /// Views are resolved from this container on every call, never cached.
        /// </summary>
        public ViewFactory(CompositionContainer container)
        {
            Contract.Requires(container != null);

            this._container = container;
        }

        /// <summary>
        /// Gets the view model types registered by this factory
        /// </summary>
        public IEnumerable<Type> ViewModelTypes
        {
            get
            {
                // The type list is rebuilt from the container on each access.
                var types = this.GetExportDictionary().Keys;
                Contract.Ensures(types != null);
                return types;
            }
        }

        /// <summary>
        /// Gets the view matching the context attribute supplied.
        /// </summary>
        /// <param name="viewModel">The view model type to match</param>
        /// <param name="viewContext">The view context to match</param>
        /// <returns>A visual matching the view context provided, or the default view context if none was supplied, or an empty FrameworkElement if neither is found.</returns>
        public Visual CreateView(object viewModel, string viewContext)
        {
            Contract.Requires(viewContext != null);

            Log.DebugFormat("Creating view for {0} (Context={1})", viewModel, viewContext);

            Visual view;
            // A null view model gets an empty FrameworkElement instead of a lookup.
            if (viewModel == null)
            {
                view = new FrameworkElement();
            }
            else
            {
                // The walk goes from most to least derived type, so an exact match on a derived
                // type wins over one on a base type; within each stage the first in export order
                // wins.
                IDictionary<Type, List<Lazy<Visual, IViewMetadata>>> exportDictionary = GetExportDictionary();
                List<Lazy<Visual, IViewMetadata>> exports = new List<Lazy<Visual, IViewMetadata>>();

                // Supplied view context's registered exports as well as default are gathered
                for (Type type = viewModel.GetType(); type != typeof(object); type = type.BaseType)
                {
                    List<Lazy<Visual, IViewMetadata>> private_exports;
                    if (exportDictionary.TryGetValue(type, out private_exports))
                    {
                        exports.AddRange(private_exports);
                    }
                }

                // check if the requested context exists in the registered exports
                var exact = exports.FirstOrDefault(v => v.Metadata.ViewContext == viewContext);
                // The default-context view is used only when no export for the requested context
                // exists on any type in the chain.
                var fallback = exports.FirstOrDefault(v => v.Metadata.ViewContext == "ViewGeneration.DefaultContext");
                var supplied = exact ?? fallback;

                // if not, show the default
                if (supplied != null)
                {
                    // Reading Value here is what actually creates the view instance.
                    var suppliedView = supplied.Value;
                    Log.DebugFormat("Found view ({0}) for view model {1} (Context={2})", suppliedView, viewModel, viewContext);
                    view = suppliedView;
                }
                else
                {
                    Log.DebugFormat("No view found for {0} or any base type", viewModel.GetType());
                    // Returning an empty element instead of null keeps template content valid.
                    view = new FrameworkElement();
                }
            }

            Contract.Ensures(view != null);
            return view;
        }

        /// <summary>
        /// Groups exports by view model type; several exports for one type are kept in their export
        /// order.
        /// </summary>
        private IDictionary<Type, List<Lazy<Visual, IViewMetadata>>> GetExportDictionary()
        {
            IEnumerable<Lazy<Visual, IViewMetadata>> exports = _container.GetExportedValue<ViewExportImporter>().Exports;
            var exportDictionary = new Dictionary<Type, List<Lazy<Visual, IViewMetadata>>>();

            // put our exports into a lookup table to find the correct metadata
            foreach (var export in exports)
            {
                var type = export.Metadata.ViewModelType;
                if (!exportDictionary.ContainsKey(type))
                {
                    exportDictionary[type] = new List<Lazy<Visual, IViewMetadata>>();
                }
                exportDictionary[type].Add(export);
            }

            return exportDictionary;
        }
    }

    /// <summary>
    /// Registers the decorated <see cref="T:System.Windows.FrameworkElement"/>
    /// class for the creation of a particular View and ViewModel.
    /// If any ViewContext is supplied then the ViewModel will output this context
    /// when the view is created.  This allows for multiple views to be created
    /// for the same ViewModel within their own Contexts.
    /// </summary>
    [MetadataAttribute, AttributeUsage(AttributeTargets.Class, Inherited = true, AllowMultiple = false)]
    public class ViewForAttribute : System.ComponentModel.Composition.ExportAttribute, IViewMetadata
    {
        /// <summary>
        /// The same contract name must be used on both sides: the export here and the ImportMany in
        /// the factory.
        /// </summary>
        internal const string ContractName = "ViewForAttributeContract";

        private readonly Type _viewModelType;

        private string _viewContext;

        public Type ViewModelType
        {
            get
            {
                Type type = _viewModelType;
                Contract.Ensures(type != null);
                return type;
            }
        }

        public string ViewContext
        {
            get
            {
                // An unset context reads as the default context, so undecorated views serve as
                // fallbacks.
                var viewContext = _viewContext ?? "ViewGeneration.DefaultContext";
                Contract.Ensures(viewContext != null);
                return viewContext;
            }
            set
            {
                _viewContext = value;
            }
        }

        public ViewForAttribute(Type viewModelType)
            : base(ContractName, typeof(Visual))
        {
            this._viewModelType = viewModelType;
        }
    }
}
