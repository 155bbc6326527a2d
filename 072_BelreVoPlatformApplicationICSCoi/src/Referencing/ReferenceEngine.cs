/*
 * Shared MEF export that groups the reference binder, the document reference service, the
 * parameter registry and the reference parameter controller for its consumers. Because the part is
 * shared, one container yields a single instance, and each dependency is exposed through a
 * read-only property. Dispose disposes whichever of these four instances implement IDisposable.
 */
using System.ComponentModel.Composition;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Application.Parameters;
using BelreVo.Platform.Application.ICS.Core;

namespace BelreVo.Platform.Application.ICS.Coi.Referencing
{
    [PartCreationPolicy(CreationPolicy.Shared)]
    [Export(typeof(ReferenceEngine))]
    public sealed class ReferenceEngine : System.IDisposable
    {
        private readonly IReferenceBinder _refBinder;
        private readonly IDocumentReferenceService _refProvider;
        private readonly IParameterRegistry _paramRegistry;
        private readonly ReferenceParameterController _refParamController;

        public IReferenceBinder Binder { get { return _refBinder; } }
        public IDocumentReferenceService Provider { get { return _refProvider; } }
        public IParameterRegistry ParameterRegistry { get { return _paramRegistry; } }
        public ReferenceParameterController ParameterController { get { return _refParamController; } }
        
        [ImportingConstructor]
        public ReferenceEngine(IReferenceBinder refBinder,
                               IDocumentReferenceService refProvider,
                               IParameterRegistry paramRegistry,
                               ReferenceParameterController refParamController)
        {
            Contract.Requires(refBinder != null);
            Contract.Requires(refProvider != null);
            Contract.Requires(paramRegistry != null);
            Contract.Requires(refParamController != null);

            _refBinder = refBinder;
            _refProvider = refProvider;
            _paramRegistry = paramRegistry;
            _refParamController = refParamController;
        }

        public void Dispose()
        {
            // The items are gathered as plain objects so that OfType can pick out those
            // implementing IDisposable, while the others are skipped.
            var items = new object[] { Binder, Provider, ParameterRegistry, ParameterController };
            items.OfType<System.IDisposable>()
                .ForEach(i => i.Dispose());
        }
    }
}
