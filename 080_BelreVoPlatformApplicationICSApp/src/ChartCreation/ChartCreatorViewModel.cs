using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.Registry;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Utilities;
using System.Collections.ObjectModel;
using System.Diagnostics.Contracts;
using System.Windows.Input;

namespace BelreVo.Platform.Application.ICS.Application.ChartCreation
{
    /// <summary>
    /// ViewModel for New chart user control
    /// </summary>
    public class ChartCreatorViewModel : ObservableBase
    {
        private readonly ObservableCollection<ChartCreatorItemViewModel> _items;
        /// <summary>
        /// Items for new chart, each item corresponds to an option for chart type
        /// </summary>
        public ReadOnlyObservableCollection<ChartCreatorItemViewModel> Items
        {
            // A new read-only wrapper is returned on each get; it still tracks later additions to
            // the underlying collection, so bindings stay current.
            get { return new ReadOnlyObservableCollection<ChartCreatorItemViewModel>(_items); }
        }

        private readonly ObservableCollection<OpenChartViewModelItem> _openChartItems;
        /// <summary>
        /// Items for opening chart, each item corresponds to an option for chart type
        /// </summary>
        public ReadOnlyObservableCollection<OpenChartViewModelItem> OpenChartItems
        {
            get { return new ReadOnlyObservableCollection<OpenChartViewModelItem>(_openChartItems); }
        }

        private readonly StrongRelayCommand _openChartCommand;
        /// <summary>
        /// Command to handle open chart
        /// </summary>
        public ICommand OpenChartCommand
        {
            get { return _openChartCommand; }
        }


        private readonly StrongRelayCommand _openEconChartCommand;
        /// <summary>
        /// Command to handle open econ chart
        /// </summary>
        public ICommand OpenEconChartCommand
        {
            get { return _openEconChartCommand; }
        }

        public bool IsEconVisible
        {
            get
            {
                // Read on every access, so a registry change after construction alters
                // IsEconVisible but not the item lists, which were fixed in the constructor.
                return RegistryAccessor.Instance.EconChartTypeEnabled;
            }
        }

        /// <summary>
        /// Represents chart types supported for The ability to conversion of IC Chart to Econ Chart
        /// </summary>
        /// <returns>If its IC Chart, its converatble to Econ chart</returns>
        public bool HasEconConversionCaccess
        {
            get
            {
                // Captured once at construction; a change in the user's entitlement needs a new
                // view model to take effect.
                return _hasEconConversionCaccess;
            }

        }

        public bool CanConvertEcon
        {
            get
            {
                // Need to show the EconChart when EconVisisble flag is enabled and the user has the Atlas_AllEcon Cacess
                return IsEconVisible && HasEconConversionCaccess;                
            }
        }

        // Caccess to identify the 01ICC code(Represents IC Chart)
        private readonly bool _hasEconConversionCaccess;

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="chartService">service for creating charts</param>
        public ChartCreatorViewModel(IChartsServices chartService)
        {
            Contract.Requires(chartService != null);
            // The order here is the display order; the economic option, when shown, is always
            // appended last.
            _items = new ObservableCollection<ChartCreatorItemViewModel>
            {
               new ChartCreatorItemViewModel(chartService, General.ChartType.HISTORICAL),
               new ChartCreatorItemViewModel(chartService, General.ChartType.SPREAD),
               new ChartCreatorItemViewModel(chartService, General.ChartType.YIELD_CURVE),
               new ChartCreatorItemViewModel(chartService, General.ChartType.VALUATION),
               new ChartCreatorItemViewModel(chartService, General.ChartType.LEGACY_INTRADAY)
            };
            // to check if user has access to 01ICC code
            _hasEconConversionCaccess = CaccessUtilities.HasCode("01ICC");


            // The open item is tagged Spread only so it takes the non-economic branch in
            // OpenChart; any non-economic type would behave the same.
            _openChartItems = new ObservableCollection<OpenChartViewModelItem>
            {
                new OpenChartViewModelItem(chartService, General.ChartType.SPREAD, "OpenInteractiveChartLabel")
            };
            //  Econ Chart creation will be applicable for Chart bar when EconVisible is enabled
            if (IsEconVisible)
            {
                _items.Add(new ChartCreatorItemViewModel(chartService, ChartType.ECONOMIC_ANALYSIS));
            }
            // show Open econ chart when econ visible is enabled and user has the above caccess
            if (CanConvertEcon)
            {
                _openChartItems.Add(new OpenChartViewModelItem(chartService, General.ChartType.ECONOMIC_ANALYSIS, "OpenEconChartLabel"));
            }
            // These commands ignore the two visibility checks; the view must hide the econ command
            // when CanConvertEcon is false.
            _openChartCommand = new StrongRelayCommand(() => chartService.OpenDocumentAsync());
            _openEconChartCommand = new StrongRelayCommand(() => chartService.OpenEconDocumentAsync());
        }
    }

}
