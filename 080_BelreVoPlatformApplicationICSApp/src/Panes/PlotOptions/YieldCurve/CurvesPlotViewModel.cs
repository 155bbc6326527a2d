/*
 * Represents the curves plot in the yield-curve plot options, where each curve is added for a
 * date. A date widget and an add command both call the same handler, so picking a date in the
 * widget adds a curve at once. The widget is preset to one day before now. The handler allows one
 * add at a time through a flag, which is cleared on the UI thread when the add task ends.
 */
using System;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using BelreVo.Platform.Application.ICS.Application.Controls;
using BelreVo.Platform.Application.ICS.Application.Controls.DateControls;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using GalaSoft.MvvmLight.Command;
using GalaSoft.MvvmLight.Threading;

namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions.YieldCurve
{
    public class CurvesPlotViewModel : PlotViewModel
    {
        private readonly DateWidgetViewModel _curveDateViewModel;
        private readonly RelayCommand _addCurveCommand;
        private bool _addingCurve = false;


        public ICommand AddCurveCommand => _addCurveCommand;


        public DateWidgetViewModel CurveDateViewModel => _curveDateViewModel;

        public override string PlotIdLabel => "Curves: ";

        public override bool CanDelete => false;
        public override bool CanAddSeries => true;

        public CurvesPlotViewModel(IServiceProvider services, YieldCurvePlotOptionsViewModel parent,
            PlotProxy plot) :
            base(services, parent, plot)
        {
            _curveDateViewModel = new DateWidgetViewModel(YieldCurveUtils.ValidCurveDateTypes,
                new ContextRelativeDate(DateTime.Now -  new TimeSpan(1, 0, 0, 0)), services);
            _addCurveCommand = new RelayCommand(AddCurveCommandHandler);

            CurveDateViewModel.PropertyChanged += (_, args) =>
            {
                if (args.PropertyName == DateWidgetViewModel.SelectedDatePropertyName)
                {
                    AddCurveCommandHandler();
                }
            };
        }

        private void AddCurveCommandHandler()
        {
            // While an earlier add is pending, a new request returns here and its date is dropped
            // rather than queued.
            if (_addingCurve)
            {
                return;
            }

            var newDate = CurveDateViewModel.GetUserSelectedDateTime();
            var addSeriesAsync = _Plot.AddYieldCurveSeriesAsync(newDate);
            _addingCurve = true;

            // The flag is cleared when the add finishes, whether it succeeds, faults or is
            // cancelled.
            this.Services.GetServiceOrThrow<ICoordinator>()
                .ContinueOnUI(addSeriesAsync, () => _addingCurve = false, TaskContinuationOptions.None);
        }
    }
}
