using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

using BelreVo.Platform.Application.ICS.Application.SeriesColorOptions;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using BelreVo.Platform.Application.ICS.Model.SeriesColorSettings;

namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions
{
    /// <summary>
    /// Editor values of a primary series.
    /// </summary>
    public class PrimarySeriesItemOptionsViewModel : SeriesBaseItemOptionsViewModel
    {
        #region Fields (3)

        private readonly BelreVo.Platform.Application.ICS.Core.ObservableProperty<SeriesColorOptionViewModel> _colorOptionViewModel;
        private readonly BelreVo.Platform.Application.ICS.Core.ObservableProperty<IEnumerable<ColorSettingType>> _supportedColorSettingTypes;
        private readonly BelreVo.Platform.Application.ICS.Core.TransformedProperty<SeriesColorOptionViewModel, ColorSettingType> _colorSettingType;

        #endregion Fields

        /// <summary>
        /// Gets or sets the color option view model.
        /// </summary>
        /// <value>
        /// The series color option view model.
        /// </value>
        public SeriesColorOptionViewModel ColorOptionViewModel
        {
            get
            {
                return _colorOptionViewModel.Value;
            }
            private set
            {
                _colorOptionViewModel.Value = value;
                // Forwards the child's change notifications under the same property names; each
                // assignment adds a handler and none is ever removed.
                _colorOptionViewModel.Value.PropertyChanged += (sender, args) => OnPropertyChanged(args);
            }
        }

        /// <summary>
        /// Gets or sets the supported color setting types.
        /// </summary>
        /// <value>
        /// The target series supported color setting types.
        /// </value>
        public IList<ColorSettingType> SupportedColorSettingTypes
        {
            get
            {
                // Returns a new copy on every read, so changes to the returned list do not reach
                // the stored value.
                return _supportedColorSettingTypes.Value.ToList();
            }
            set
            {
                _supportedColorSettingTypes.Value = value;
            }
        }

        /// <summary>
        /// Returns true if the concrete item options viewmodel supports color options.
        /// </summary>
        public override bool SupportsColorOptions
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Gets or sets the type of the color setting.
        /// </summary>
        /// <value>
        /// The type of the color setting.
        /// </value>
        public ColorSettingType ColorSettingType
        {
            get
            {
                return _colorSettingType.Value;
            }
            set
            {
                // Setting the type builds a new colour option view model; the value read back
                // comes from that view model, not from this setter.
                ColorOptionViewModel = SeriesColorOptionViewModel.Create(value, Series, Services);
            }
        }

        /// <summary>
        /// Returns target series that can be edited in PlotOptions dialog.
        /// </summary>
        /// <value>
        /// The series.
        /// </value>
        public SeriesProxy Series
        {
            get { return (SeriesProxy)Model; }
        }

        #region Constructors (1) 

        /// <summary>
        /// Initializes a new instance of the <see cref="PrimarySeriesItemOptionsViewModel" /> class.
        /// </summary>
        /// <param name="services">The services.</param>
        /// <param name="series">The series.</param>
        /// <param name="chart">The chart.</param>
        public PrimarySeriesItemOptionsViewModel(IServiceProvider services, SeriesProxy series, ChartProxy chart)
            : base(services, series, chart)
        {
            _colorOptionViewModel = CreateProperty<SeriesColorOptionViewModel>("ColorOptionViewModel");
            // Recomputed whenever ColorOptionViewModel changes; it falls back to the enum default
            // while no view model is set.
            _colorSettingType = TransformProperty<SeriesColorOptionViewModel, ColorSettingType>("ColorSettingType", this, vm => vm != null ? vm.ColorSettingType : default(ColorSettingType), "ColorOptionViewModel");
            _supportedColorSettingTypes = CreateProperty<IEnumerable<ColorSettingType>>("SupportedColorSettingTypes", Enumerable.Empty<ColorSettingType>()); 

            // Runs after all properties exist, because initialization can call InitColorOptions,
            // which writes them.
            InitializeFrom(Series);
        }

        /// <summary>
        /// Inits the color options.
        /// </summary>
        /// <param name="modelSetting">The model setting.</param>
        protected override void InitColorOptions(ISeriesColorSetting modelSetting)
        {
            // This builds a view model for the type alone, and the next line at once replaces it
            // with one built from the full model setting.
            ColorSettingType = modelSetting.ColorSettingType;
            ColorOptionViewModel = SeriesColorOptionViewModel.Create(modelSetting, Series, Services);
            // The current type is added to the supported list so the selector always contains it;
            // Union also removes duplicates.
            SupportedColorSettingTypes = Series.SupportedColorSettingTypes
                .Union(new[] { ColorSettingType })
                .ToList();
        }

        protected override Task ApplyColorOptions()
        {
            // Nothing is applied while no colour option view model has been created; a completed
            // task is returned instead.
            if(ColorOptionViewModel == null)
            {
                return Tasks.NoOp;
            }

            return ColorOptionViewModel.Apply();
        }

        public override Task ApplyAsync()
        {
            return ApplyToAsync(Series);
        }
        #endregion Constructors
    }
}
