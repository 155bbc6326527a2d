/*
 * Supplies the spread chart's top toolbar with a spread identifier parameter view model and with
 * open and save commands. Both commands look up the charts service from the service provider each
 * time they run, rather than once at construction. They then start either opening a document or
 * saving the active document through that service.
 */
namespace BelreVo.Platform.Application.ICS.Application.Toolbars.TopToolbars.SpreadChartTopToolbar
{
    using System;
    using System.Windows.Input;
    using BelreVo.Platform.Application.ICS.Application.Parameters;
    using BelreVo.Platform.Application.ICS.Application.Parameters.UI;
    using BelreVo.Platform.Application.ICS.Application.Services;
    using BelreVo.Platform.Application.ICS.Core;
    using BelreVo.Platform.Application.ICS.Model;
    using BelreVo.Platform.Application.ICS.Model.Proxies;
    using GalaSoft.MvvmLight.Command;

    class SpreadChartTopToolbarViewModel : TopToolbarViewModel
    {
        public override double CollapseWidthNewOpenSaveChart => 780;

        private readonly SpreadChartProxy _proxy;
        private readonly RelayCommand _launchOpenDialog;
        private readonly RelayCommand _launchSaveDialog;
        private readonly SpreadIdentifierParameterViewModel _spreadIdentifierParameter;
        private readonly Action _launchOpenDialogAction;
        private readonly Action _launchSaveDialogAction;

        public SpreadIdentifierParameterViewModel SpreadIdentifierParameter
        {
            get { return _spreadIdentifierParameter; }
        }

        public SpreadChartTopToolbarViewModel(SpreadChartProxy proxy, EngineProxy engine, ChartlistEngineProxy clEngine, IServiceProvider service)
            : base(proxy, engine, clEngine, service)
        {
            _proxy = proxy;
            _spreadIdentifierParameter = new SpreadIdentifierParameterViewModel(service, new SpreadIdentifierParameter(_proxy));

            // The service is requested by the ChartsServices type and cast to IChartsServices; a
            // missing service, or one not implementing the interface, throws
            // InvalidOperationException when the command executes, not when the view model is
            // built.
            _launchOpenDialogAction = () =>
            {
                var charts = service.GetService(typeof(ChartsServices)) as IChartsServices;
                if (charts == null)
                {
                    throw new InvalidOperationException();
                }

                charts.OpenDocumentAsync();
            };

            // Same lookup and failure rule as the open action, but it saves the currently active
            // document.
            _launchSaveDialogAction = () =>
            {
                var charts = service.GetService(typeof(ChartsServices)) as IChartsServices;
                if (charts == null)
                {
                    throw new InvalidOperationException();
                }

                charts.SaveActiveDocumentAsync();
            };

            // RelayCommand is built without a can-execute predicate, so both commands always
            // report that they can execute.
            _launchOpenDialog = new RelayCommand(_launchOpenDialogAction);
            _launchSaveDialog = new RelayCommand(_launchSaveDialogAction);
        }

        public ICommand LaunchOpenDialog => _launchOpenDialog;
        public ICommand LaunchSaveDialog => _launchSaveDialog;
    }
}
