namespace BelreVo.Platform.Application.ICS.Application.ChartlistEditor
{
    using Core;
    using Panes.ChartsPane;
    using System;
    using System.Windows.Input;
    using General;
    using Model.Documents;
    using IO;

    internal class ChartlistInternalChartViewModel : ChartlistInternalItemViewModel
    {
        private readonly ObservableProperty<FilePathInfo> _chartPath;

        public FilePathInfo ChartPath
        {
            get
            {
                return _chartPath.Value;
            }
            set
            {
                // The label is taken from the path name rather than saved separately, so each path
                // change also renews the displayed label.
                _chartPath.Value = value;

                // Developer Note: We need to update the Label that is used to display it for view binding. Expected
                // behavior is that the path is stored along with the label (which is what is stored in constants) so 
                // that label does not need to be saved as well.
                Label = value.Name;
            }
        }

        public ChartlistInternalChart Chart 
        { 
            get
            { 
                return _item as ChartlistInternalChart;
            }
        }

        public ChartlistInternalChartViewModel(IServiceProvider services, ChartlistInternalChart chart, TreeViewItemViewModel parent)
            : base(services, chart, parent, false)
        {
            _chartPath = CreateProperty<FilePathInfo>("Path");

            // Model updates for "Path" arrive untyped; anything that is not a FilePathInfo is
            // ignored.
            ModelPropertyChangedActions.Add("Path", o => {
                if (o is FilePathInfo)
                {
                    ChartPath = (FilePathInfo)o;
                }
            });

            _deleteChartCommand = new GalaSoft.MvvmLight.Command.RelayCommand(() => DeleteMyself());
            // Subscribing and the first data request run on the model's scheduler. The
            // subscription comes first, so the reply to RequestForCopyOfData reaches
            // ModelPropertyChanged and fills ChartPath.
            Coordinator.ScheduleOnModel(() => {

                Chart.PropertyChangedWithData += ModelPropertyChanged;

                Chart.RequestForCopyOfData("Path");

            });
        }

        /// <summary>
        /// Compares by reference, so the view model matches only the exact chart instance it wraps.
        /// </summary>
        public override bool ModelIsSameAs(object model)
        {
            return model == Chart;
        }

        private readonly GalaSoft.MvvmLight.Command.RelayCommand _deleteChartCommand;
        public ICommand DeleteChartCommand
        {
            get
            {
                return _deleteChartCommand;
            }
        }
    }
}
