/*
 * Exposes the active chart document and a display label for the charts pane, along with commands
 * to save, save as, open or create a chart and to open the chart options dialog. The document
 * comes from the chartlist engine's "ActiveChartDocument" binding. The label is fed from the
 * documents manager's "CurrentChart" notification: subscribing and requesting an initial copy are
 * scheduled on the model side, and each incoming FilePathInfo's Name is copied into Label.
 * Disposing schedules the matching unsubscription on the model side.
 */
using System;
using System.Windows.Input;
using BelreVo.Platform.Application.ICS.Application.Messages;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.Model.DocumentsManager;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using GalaSoft.MvvmLight.Command;
using GalaSoft.MvvmLight.Messaging;

namespace BelreVo.Platform.Application.ICS.Application.Panes.ChartsPane
{
    internal class CurrentChartViewModel : BaseViewModel
    {
        private readonly ChartDocumentsManager _chartsMgr;

        private readonly BoundProperty<Model.Documents.ChartDocument> _currentChartDocument;
        public Model.Documents.ChartDocument CurrentChartDocument => _currentChartDocument.Value;

        private readonly ObservableProperty<string> _label;
        public string Label
        {
            get => _label.Value;
            set => _label.Value = value;
        }

        public CurrentChartViewModel(IServiceProvider services, ChartlistEngineProxy chartlistEngine, EngineProxy engineProxy)
            : base(services)
        {
            // Only chartlistEngine is checked here because it is dereferenced straight away;
            // engineProxy is read later, when the options dialog action runs.
            if (chartlistEngine == null)
                throw new ArgumentNullException("chartlistEngine");

            _chartsMgr = chartlistEngine.ChartsMgr;

            _label = CreateProperty<string>("Label");

            // Each command looks up IChartsServices when it runs and passes CurrentChartDocument
            // as it is at that moment, not as it was at construction.
            _saveChartCommand = new RelayCommand(() => Services.GetService<IChartsServices>().SaveDocumentAsync(CurrentChartDocument));
            _saveAsChartCommand = new RelayCommand(() => Services.GetService<IChartsServices>().SaveAsDocumentAsync(CurrentChartDocument));
            _openChartCommand = new RelayCommand(() => Services.GetService<IChartsServices>().OpenDocumentAsync());
            // A new chart is requested with an empty name and the ChartType given as the command
            // parameter.
            _newChartCommand = new RelayCommand<ChartType>(type => Services.GetService<IChartsServices>().NewDocumentAsync("", type, false));
                        
            // The chart proxy is read from engineProxy each time the message is sent, and the
            // predicate passed with it accepts every value.
            _launchChartOptionsDialogAction = () => Services.GetService<IMessenger>()
                .Send(new ChartOptionsDialogMessage(engineProxy.CurrentChartProxy, t => true));
            _launchChartOptionsDialogCommand = new RelayCommand(_launchChartOptionsDialogAction);

            _currentChartDocument = BindProperty<Model.Documents.ChartDocument>("ActiveChartDocument", chartlistEngine);

            // The handler is registered before the subscription is scheduled, so the reply to the
            // request below already finds it; a payload that is not a FilePathInfo would throw
            // InvalidCastException in the cast.
            ModelPropertyChangedActions.Add("CurrentChart", obj => { Label = ((FilePathInfo)obj).Name; });
            Coordinator.ScheduleOnModel(
            () =>
            {
                // Subscribing before requesting the copy ensures the "CurrentChart" reply is
                // delivered to ModelPropertyChanged.
                _chartsMgr.PropertyChangedWithData += ModelPropertyChanged;
                _chartsMgr.RequestForCopyOfData("CurrentChart");
            });
        }

        #region Disposing

        private bool _isDisposed;
        /// <summary>
        /// The flag makes repeated calls do nothing, and the unsubscription is scheduled on the
        /// model side rather than run immediately.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (_isDisposed)
                return;

            if (disposing)
            {
                Coordinator.ScheduleOnModel(
                () =>
                {
                    _chartsMgr.PropertyChangedWithData -= ModelPropertyChanged;
                });
            }
                
            _isDisposed = true;
        }

        #endregion

        #region Commands

        private readonly RelayCommand _saveChartCommand;
        public ICommand SaveChartCommand => _saveChartCommand;

        private readonly RelayCommand _saveAsChartCommand;
        public ICommand SaveAsChartCommand => _saveAsChartCommand;

        private readonly RelayCommand _openChartCommand;
        public ICommand OpenChartCommand => _openChartCommand;

        private readonly RelayCommand<ChartType> _newChartCommand;
        public ICommand NewChartCommand => _newChartCommand;

        private readonly Action _launchChartOptionsDialogAction;
        private readonly RelayCommand _launchChartOptionsDialogCommand;
        public ICommand LaunchChartOptionsDialogCommand => _launchChartOptionsDialogCommand;
        #endregion
    }
}
