/*
 * Builds a debug list of the parameters of the engine's current chart and its plots, and lets a
 * user take or release control of each one through a parameter registry. The controller creates
 * the view models when it is constructed. Each view model registers its parameter with the
 * registry and listens to the registry's controller-changed event to keep its IsControlled flag
 * current. Setting IsControlled only asks the registry to change the controller; the flag itself
 * changes when the registry raises that event for the matching parameter. Edit shows the dialog,
 * which is bound to the controller, and one overload highlights a parameter first.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Threading;
using BelreVo.Platform.Application.ICS.Application.Parameters;
using BelreVo.Platform.Application.ICS.Application.Svg;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model.Proxies;

namespace BelreVo.Platform.Application.ICS.Application.DebugViews.Parameters
{
    /// <summary>
    /// Parameter Controller for the Debug Menu item
    /// </summary>
    class DebugParameterController : IParameterController
    {
        /// <summary>
        /// Per-instance number taken from _count and used only in Name; the first controller
        /// created gets 1, so its Name is "Debug Controller #1".
        /// </summary>
        private readonly int _id;

        /// <summary>
        /// Shared by all instances and incremented atomically with Interlocked, so controllers
        /// built on different threads still get distinct ids.
        /// </summary>
        private static int _count;

        private readonly IParameterRegistry _registry;
        private readonly DebugParameterControllerDialog _dialog;
        private readonly EngineProxy _engine;
        private readonly BulkObservableCollection<DebugParameterViewModel> _parameters;

        public string Name
        {
            get
            {
                Contract.Ensures(Contract.Result<string>() != null);
                return "Debug Controller #" + _id;
            }
        }

        public System.Windows.Media.ImageSource Image
        {
            get
            {
                Contract.Ensures(Contract.Result<System.Windows.Media.ImageSource>() != null);

                const string path = "pack://application:,,,/ICS_Application;component/Resources/SvgIcons/options.svg";
                // The icon is loaded from the pack URI each time the property is read; nothing is
                // cached here.
                var image = SvgHelperFunctions.GetImageSource(path);

                return image;
            }
        }

        public ReadOnlyObservableCollection<DebugParameterViewModel> Parameters
        {
            // Each read wraps the same backing collection in a new read-only view, so later
            // changes made by CreateParameters still show through it.
            get { return new ReadOnlyObservableCollection<DebugParameterViewModel>(_parameters); }
        }

        public DebugParameterController(IParameterRegistry registry, EngineProxy engine)
        {
            Contract.Requires(registry != null);
            Contract.Requires(engine != null);

            _id = Interlocked.Increment(ref _count);

            _engine = engine;
            _registry = registry;
            // The dialog is created once per controller and binds to the controller itself, so
            // every Edit call reuses the same window.
            _dialog = new DebugParameterControllerDialog {DataContext = this};
            _parameters = new BulkObservableCollection<DebugParameterViewModel>();

            // Runs last, after _registry and _engine are set, because the view models it builds
            // need both.
            CreateParameters();
        }

        /// <summary>
        /// Groups the chart and plot parameters for easy binding 
        /// </summary>
        public void CreateParameters()
        {
            // Chart parameters come first, then plot parameters in plot order, and the list given
            // to Reset keeps this order.
            ChartParameter[] chartParameters = ApplicationParameterFactory.CreateParameters(_engine.CurrentChartProxy).ToArray();
            PlotParameter[] plotParameters =
                _engine.CurrentChartProxy.PlotProxies.SelectMany(
                    p => ApplicationParameterFactory.CreateParameters(p)).ToArray();

            List<DebugParameterViewModel> parameters = new List<DebugParameterViewModel>();

            parameters.AddRange(chartParameters.Select(p => new DebugParameterViewModel(_registry, this, p) {Label = "Chart"}));
            // Each view model registers its parameter with the registry in its constructor, so
            // building this list registers every parameter.
            parameters.AddRange(plotParameters.Select(p => new DebugParameterViewModel(_registry, this, p) {Label = "Plot " + p.Plot.PlotNumber}));

            // The whole list is handed over in one Reset call rather than added item by item.
            _parameters.Reset(parameters); 
        }

        public void Edit()
        {
            _dialog.Show();
            _dialog.Activate();
        }

        public void Edit(ParameterIdentifier parameter)
        {
            Contract.Requires(parameter != null);

            foreach (var item in Parameters)
            {
                // Every item is updated: the matching identifier is highlighted and all others are
                // cleared, so only the requested parameter stays marked.
                item.IsHighlighted = parameter == item.Parameter.Identifier;
            }

            // Show makes the dialog visible, and Activate brings it to the front when it is
            // already open.
            _dialog.Show();
            _dialog.Activate();
        }
    }

    /// <summary>
    /// Lets VMers select and debug easily. Hooray!
    /// </summary>
    class DebugParameterViewModel : BelreVo.Platform.Application.ICS.Core.ObservableBase
    {
        private readonly IParameterRegistry _registry;
        private readonly DebugParameterController _controller;
        private readonly ApplicationParameter _parameter;

        private bool _isControlled;
        private bool _isHighlighted;
        private string _label;

        public ApplicationParameter Parameter
        {
            get { return _parameter;}
        }

        public string Label
        {
            get { return _label; }
            set { SetProperty(ref _label, value); }
        }

        public bool IsControlled
        {
            get { return _isControlled; }
            set
            {
                // _isControlled is not set here; the ParameterControllerChanged handler added in
                // the constructor updates it and raises the change notification.
                if (value)
                {
                    _registry.SetController(_parameter.Identifier, _controller);
                }
                else
                {
                    _registry.ClearController(_parameter.Identifier);
                }
            }
        }

        public bool IsHighlighted
        {
            get { return _isHighlighted; }
            set { SetProperty(ref _isHighlighted, value); }
        }

        public DebugParameterViewModel(IParameterRegistry registry, DebugParameterController controller, ApplicationParameter parameter)
        {
            _registry = registry;
            _controller = controller;
            _parameter = parameter;

            registry.Register(parameter);
            // The starting state comes from the registry: true only if this controller already
            // owns the parameter.
            _isControlled = registry.GetController(parameter) == _controller;

            _registry.ParameterControllerChanged += (s, e) =>
                                                        {
                                                            // The handler receives changes for every parameter,
                                                            // so it filters to its own; if another controller
                                                            // takes over, e.NewController differs and
                                                            // IsControlled turns false.
                                                            if (e.Parameter == parameter)
                                                            {
                                                                SetProperty(ref _isControlled, e.NewController == _controller, "IsControlled");
                                                            }
                                                        };
        }
    }
}
