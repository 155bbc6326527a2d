using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using GalaSoft.MvvmLight.Command;
using System.Diagnostics.Contracts;
using System.Resources;
using System.Windows.Input;

namespace BelreVo.Platform.Application.ICS.Application.ChartCreation
{
    /// <summary>
    /// Class for open chart option
    /// </summary>
    public class OpenChartViewModelItem : ObservableBase
    {
        private readonly IChartsServices _chartService;

        private readonly ChartType _type;
        public ChartType ChartType
        {
            get { return _type; }
        }

        private readonly string _name;
        public string Name
        {
            get { return _name; }
        }

        private readonly ICommand _openChartCommand;
        /// <summary>
        /// Command to handle open chart
        /// </summary>
        public ICommand OpenChartCommand
        {
            get { return _openChartCommand; }
        }

        /// <summary>
        /// Class for representing open chart option
        /// </summary>
        /// <param name="chartService">service for opening chart</param>
        /// <param name="type">chart type</param>
        /// <param name="resourceId">resource for the option value</param>
        public OpenChartViewModelItem(IChartsServices chartService, ChartType type, string resourceId)
        {
            Contract.Requires(chartService != null);

            _chartService = chartService;
            _type = type;
            var resourceManager = ChartCreationResources.ResourceManager;
            // A missing resource key yields a null name rather than an exception, so a mistyped
            // resourceId shows an empty label instead of failing here.
            _name = resourceManager.GetString(resourceId);

            _openChartCommand = new RelayCommand(OpenChart);
        }

        /// <summary>
        /// Method for opening the chart
        /// </summary>
        public void OpenChart()
        {
            // Only EconomicChart goes to the econ open path; every other chart type, including the
            // Spread item the start screen builds, opens through the standard document dialog.
            if (_type.Equals(ChartType.ECONOMIC_ANALYSIS))
            {

                // The returned task is not awaited, so the command returns at once and any failure
                // surfaces inside the service, not here.
                _chartService.OpenEconDocumentAsync();
            }
            else
            {
                _chartService.OpenDocumentAsync();
            }
        }
    }
}
