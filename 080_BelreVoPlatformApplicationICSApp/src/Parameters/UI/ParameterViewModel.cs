namespace BelreVo.Platform.Application.ICS.Application.Parameters.UI
{
    using System.Diagnostics.Contracts;
    using System.Threading.Tasks;
    using System.Windows.Input;
    using BelreVo.Platform.Application.ICS.Application.Infrastructure;
    using BelreVo.Platform.Application.ICS.Core;
    using log4net;

    /// <summary>
    /// View Model (UI Interface) to an underlying <see cref="ApplicationParameter"/>.
    /// </summary>
    public class ParameterViewModel : ObservableBase
    {
        /// <summary>
        /// One logger is shared by every parameter view model and its subclasses.
        /// </summary>
        private static readonly ILog Log = LogManager.GetLogger(typeof(ParameterViewModel));

        private readonly ApplicationParameter _parameter;
        private readonly IParameterRegistry _registry;
        /// <summary>
        /// Null means the parameter is managed independently; any non-null value makes IsControlled
        /// true.
        /// </summary>
        private IParameterController _controller;

        private bool _isBatchingChanges;

        /// <summary>
        /// Gets the parameter.
        /// </summary>
        /// <value>
        /// The parameter.
        /// </value>
        protected ApplicationParameter Parameter => _parameter;

        /// <summary>
        /// Gets a value indicating whether this instance is supported.
        /// </summary>
        /// <value>
        ///   <c>true</c> if this instance is supported; otherwise, <c>false</c>.
        /// </value>
        public bool IsSupported
        {
            get
            {
                return _parameter.IsSupported;
            }
        }

        /// <summary>
        /// Gets a value indicating whether this instance is active.
        /// </summary>
        /// <value>
        ///   <c>true</c> if this instance is active; otherwise, <c>false</c>.
        /// </value>
        public bool IsActive
        {
            get
            {
                return _parameter.IsActive;
            }
        }

        /// <summary>
        /// Gets a value indicating whether this instance is controlled.
        /// </summary>
        /// <value>
        ///   <c>true</c> if this instance is controlled; otherwise, <c>false</c>.
        /// </value>
        public bool IsControlled
        {
            get
            {
                return _controller != null;
            }
        }

        /// <summary>
        /// Gets the controller currently managing the value of the parameter or null
        /// if the view model is independently managed.
        /// </summary>
        /// <value>The controller.</value>
        public IParameterController Controller
        {
            get
            {
                return _controller;
            }
            private set
            {
                SetProperty(ref _controller, value);
            }
        }

        /// <summary>
        /// Gets the command to invoke to activate the controller if the parameter is controlled.
        /// </summary>
        /// <value>
        /// The activate controller command.
        /// </value>
        public ICommand ActivateControllerCommand
        {
            get
            {
                // A new command is created on each read, so bindings that read this property more
                // than once get distinct instances.
                return new StrongRelayCommand(ActivateController);
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether this instance is 
        /// batching changes.
        /// </summary>
        /// <value>
        /// <c>true</c> if this instance is batching changes; otherwise, <c>false</c>.
        /// </value>
        public bool IsBatchingChanges
        {
            get
            {
                return _isBatchingChanges;
            }

            set
            {
                SetProperty(ref _isBatchingChanges, value);                
            }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="ParameterViewModel"/> class.
        /// </summary>
        /// <param name="parameter">The parameter.</param>
        /// <param name="registry">The registry.</param>
        protected ParameterViewModel(ApplicationParameter parameter, IParameterRegistry registry)
        {
            Contract.Requires(parameter != null);
            Contract.Requires(registry != null);

            _parameter = parameter;
            _registry = registry;
            // The current controller is read before subscribing, so a change raised after this
            // point still arrives through the event handler.
            _controller = registry.GetController(parameter);

            // Registration happens in the constructor, so every instance registers its parameter
            // with the registry as soon as it is built.
            registry.Register(parameter);
            // The handler is wrapped weakly so the registry's event does not keep this view model
            // alive.
            registry.ParameterControllerChanged += WeakEventHandler.Wrap<ParameterControllerChangedEventArgs>(this, OnParameterControllerChanged);

            // Raises IsControlled whenever Controller changes, because IsControlled is computed
            // from the controller field.
            this.ForwardProperty(this, v => v.Controller, v => v.IsControlled, OnPropertyChanged);
            // Re-raises the parameter's own change notifications under this view model's property
            // names so bindings refresh.
            parameter.ForwardProperty(this, p => p.IsSupported, v => v.IsSupported, OnPropertyChanged);
            parameter.ForwardProperty(this, p => p.IsActive, v => v.IsActive, OnPropertyChanged);
        }

        /// <summary>
        /// Triggers the controller associate with the parameter to activate it for
        /// editing, if the parameter is controlled. Otherwise, no action is taken.
        /// </summary>
        public void ActivateController()
        {
            // Does nothing when the parameter is not controlled.
            if (IsControlled)
            {
                _controller.Edit(_parameter.Identifier);
            }
        }

        private void OnParameterControllerChanged(object sender, ParameterControllerChangedEventArgs e)
        {
            // The registry raises this event for every registered parameter, so only changes to
            // this instance's parameter are taken.
            if (e.Parameter == _parameter)
            {
                Log.InfoFormat("Controller of {0} changed; Old={1}, New={2}", e.Parameter, e.OldController, e.NewController);
                // Going through the property setter raises Controller, and by forwarding
                // IsControlled, which re-enables or disables the decorated content.
                Controller = e.NewController;
            }
        }

        /// <summary>
        /// When overridden in a derived class, attempts to set the associated
        /// underlying parameter to whatever the current value represented in the view model is.
        /// </summary>
        public virtual Task ApplyAsync()
        {
            // A controlled parameter never applies locally; the call returns a completed no-op
            // task and logs a warning instead.
            if (IsControlled)
            {
                Log.WarnFormat("Attempted to apply value for {0} while it is controlled by {1}; ignoring", Parameter, Controller);
                return Core.Tasks.NoOp;
            }

            return Parameter.ApplyAsync();
        }

        /// <summary>
        /// Applies the changes unless the viewmodel is currently batching the changes.
        /// In that case, the effective changes are delayed until further notice (or consumer
        /// calls the <see cref="ApplyAsync" /> method explicitly.
        /// </summary>
        /// <returns>A <see cref="Task" /> representing the asynchronous operation.</returns>
        protected Task ApplyUnlessBatchingAsync()
        {
            // While batching, setters still change the parameter's pending state, but nothing is
            // applied until ApplyAsync is called.
            return _isBatchingChanges
                ? Core.Tasks.NoOp
                : ApplyAsync();
        }
    }
}
