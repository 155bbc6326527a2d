/*
 * Describes one chart type offered for creation. The constructor builds every displayed value
 * once: the name and description are read from ChartCreationResources using keys made from the
 * chart type, and the image path is taken from a case-insensitive dictionary of SVG icons. The
 * command asks the charts service for a new document of that type, and nothing changes after
 * construction.
 */
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.Documents;
using GalaSoft.MvvmLight.Command;
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Resources;
using System.Windows.Input;

namespace BelreVo.Platform.Application.ICS.Application.ChartCreation
{
    /// <summary>
    /// Item viewmodel for chart creation user control
    /// </summary>
    public class ChartCreatorItemViewModel : ObservableBase
    {
        /// <summary>
        /// Each format is filled with the ChartType's string form, so YIELD_CURVE gives the
        /// resource key "YIELD_CURVE_Name".
        /// </summary>
        private const string NameKeyFormat = "{0}_Name";

        private const string DescriptionKeyFormat = "{0}_Description";

        /// <summary>
        /// This key is looked up in _icSplashImageLocations, not in the resource file, so
        /// "YIELD_CURVE_Image" yields "SvgChartIcons/YieldCurve.svg".
        /// </summary>
        private const string ImageKeyFormat = "{0}_Image";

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

        private readonly string _description;
        public string Description
        {
            get { return _description; }
        }

        private readonly Uri _imageUri;
        public Uri ImageUri
        {
            get { return _imageUri; }
        }

        private readonly ICommand _createChartCommand;
        /// <summary>
        /// Command to handle create chart
        /// </summary>
        public ICommand CreateChartCommand
        {
            get { return _createChartCommand; }
        }

        /// <summary>
        /// the dictionary contains the files to be used as ic splash images e.g. YIELD_CURVE_Image = SvgChartIcons/YieldCurve.svg
        /// </summary>
        private readonly Dictionary<string, string> _icSplashImageLocations = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase)
        {
            { "YIELD_CURVE_Image","SvgChartIcons/YieldCurve.svg" },
            { "VALUATION_Image","SvgChartIcons/ValuationScenario.svg" },
            { "SPREAD_Image","SvgChartIcons/BondSpread.svg" },
            { "INTRADAY_PRICE_Image","SvgChartIcons/Price.svg" },
            { "HISTORICAL_Image","SvgChartIcons/GenericTimeSeries.svg" },
            { "PRICE_Image","SvgChartIcons/Price.svg" },
            { "ECONOMIC_ANALYSIS_Image","SvgChartIcons/GenericTimeSeries.svg" },
        };
        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="chartService">service for creating charts</param>
        /// <param name="type">chart type</param>
        public ChartCreatorItemViewModel(IChartsServices chartService, ChartType type)
        {
            Contract.Requires(chartService != null);
            
            _chartService = chartService;
            _type = type;
            var resourceManager = ChartCreationResources.ResourceManager;
            // ResourceManager.GetString returns null for a key it cannot find, so Name and
            // Description can be null.
            _name = resourceManager.GetString(string.Format(NameKeyFormat, type));
            _description = resourceManager.GetString(string.Format(DescriptionKeyFormat, type));
            // The dictionary indexer throws KeyNotFoundException for a type that has no entry, so
            // every type passed in needs a matching key; letter case is ignored in the match.
            _imageUri = Resources.CreateImageUri(_icSplashImageLocations[string.Format(ImageKeyFormat, type)]);
            // No canExecute predicate is given to RelayCommand, so the command is always enabled.
            _createChartCommand = new RelayCommand(CreateChart);
        }

        /// <summary>
        /// Method for creating chart
        /// </summary>
        public void CreateChart()
        {
            // The returned task is not awaited, so the command returns before document creation
            // finishes.
            _chartService.NewDocumentAsync(string.Empty, _type);                                                
        }       

    
    }
}
