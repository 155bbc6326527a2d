/*
 * Base for parameters that hold a value for one model object and push it to that object
 * asynchronously. Each instance pairs a descriptor with the model in a ParameterIdentifier and
 * exposes two observable flags, IsSupported and IsActive, which subclasses change through
 * protected setters. ApplyAsync is the public entry point: it checks IsSupported and only then
 * hands over to the subclass's ApplyCoreAsync.
 */
using System.Diagnostics.Contracts;
using System.Threading.Tasks;
using log4net;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model.Proxies;

namespace BelreVo.Platform.Application.ICS.Application.Parameters
{
    public abstract class ApplicationParameter : ObservableBase
    {
        private static readonly ILog Log = LogManager.GetLogger(typeof(ApplicationParameter));

        /// <summary>
        /// Fixed at construction; Descriptor and Identifier both read from it, so they always refer
        /// to the same descriptor.
        /// </summary>
        private readonly ParameterIdentifier _identifier;
        private bool _isSupported;
        private bool _isActive;

        public ApplicationParameterDescriptor Descriptor
        {
            get
            {
                return _identifier.Descriptor;
            }
        }

        public ParameterIdentifier Identifier
        {
            get
            {
                return _identifier;
            }
        }
        
        /// <summary>
        /// Indicates if a chart supports this parameter.
        /// </summary>
        public bool IsSupported
        {
            get
            {
                return _isSupported;
            }

            // Routed through the inherited SetProperty rather than a plain field write, so the
            // base class can notify listeners of the change.
            protected set
            {
                SetProperty(ref _isSupported, value);
            }
        }

        /// <summary>
        /// Indicates if a chart should use this parameter.
        /// </summary>
        public bool IsActive
        {
            get
            {
                return _isActive;
            }

            protected set
            {
                SetProperty(ref _isActive, value);
            }
        }

        protected ApplicationParameter(ApplicationParameterDescriptor descriptor, ModelProxy model)
        {
            Contract.Requires(descriptor != null);
            Contract.Requires(model != null);

            // Both flags start true; a subclass must clear them itself when the model cannot take
            // the value or should not use it.
            _isSupported = true;
            _isActive = true;
            _identifier = new ParameterIdentifier(descriptor, model);
        }

        public Task ApplyAsync()
        {
            // An unsupported parameter is not treated as an error: the call logs a warning and
            // returns Tasks.NoOp without reaching ApplyCoreAsync.
            if (!IsSupported)
            {
                Log.WarnFormat("Attempted to set unsupported parameter '{0}'", Descriptor);
                return Tasks.NoOp;
            }

            return ApplyCoreAsync();
        }

        protected abstract Task ApplyCoreAsync();
        public override string ToString()
        {
            Contract.Ensures(Contract.Result<string>() != null);
            return Descriptor.ToString();
        }
    }
}
