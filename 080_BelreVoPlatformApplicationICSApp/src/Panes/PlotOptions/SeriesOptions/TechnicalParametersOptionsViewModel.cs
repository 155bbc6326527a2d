namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions.SeriesOptions
{
    using System;
    using System.Collections.Generic;
    using Infrastructure;
    using System.Diagnostics.CodeAnalysis;
    using Core;

    /// <summary>
    /// A view model for the TPOptionsView, this view model holds any 
    /// technical parameters.
    /// </summary>
    public class TechnicalParametersOptionsViewModel : ViewModelBase
    {
        /// <summary>
        /// The name of the ShowSeriesTechnicalParameters property
        /// </summary>
        /// <seealso cref="ShowSeriesTechnicalParameters"/>
        public const string ShowSeriesTechnicalParametersPropertyName = "ShowSeriesTechnicalParameters";

        #region TechnicalParameters

        /// <summary>
        /// The name of the TechnicalParameters property.
        /// </summary>
        /// <seealso cref="TechnicalParameters"/>
        public const string TechnicalParametersPropertyName = "TechnicalParameters";
        #endregion
        
        #region Fields

        /// <summary>
        /// Backs 'ShowSeriesTechnicalParameters' property
        /// </summary>
        /// <seealso cref="ShowSeriesTechnicalParameters"/>
        private readonly ObservableProperty<bool> _ShowSeriesTechnicalParameters;

        /// <summary>
        /// Holds one display object per key/value pair, in the order the pairs were enumerated.
        /// </summary>
        private ObservableCollectionProperty<TechnicalParameterDisplayObject> _technicalParameter;

        #endregion // Fields

        #region Constructor
        /// <summary>
        /// Initializes a new instance of the 
        /// <see cref="TechnicalParametersOptionsViewModel" /> class.
        /// </summary>
        /// <param name="services">A service provider</param>
        /// <param name="visible">Visibility of series technical parameters</param>
        /// <param name="technicalParameters">Technical parameters for
        /// the technical study.</param>
        /// <exception cref="ArgumentNullException"><paramref name="services"/>
        /// is null.</exception>
        /// <exception cref="ArgumentNullException">
        /// <paramref name="technicalParameters"/> is null.</exception>
        public TechnicalParametersOptionsViewModel(
            IServiceProvider services,
            bool visible,
            IEnumerable<KeyValuePair<string, string>> technicalParameters)
            : base(services)
        {
            // The visibility flag is set before the list is built; the list is created once and
            // not rebuilt here.
            this._ShowSeriesTechnicalParameters =
                CreateProperty(ShowSeriesTechnicalParametersPropertyName,
                visible);

            List<TechnicalParameterDisplayObject> technicalParameterList = new List<TechnicalParameterDisplayObject>();
            // An empty sequence yields an empty collection; duplicate keys each get their own
            // entry.
            foreach (var kParam in technicalParameters)
            {
                TechnicalParameterDisplayObject val = new TechnicalParameterDisplayObject(kParam.Key, kParam.Value);
                technicalParameterList.Add(val);
            }
            _technicalParameter = CreateCollection(TechnicalParametersPropertyName, technicalParameterList);
        }

        #endregion
        #region Public Properties

        /// <summary>
        /// Gets or sets whether the technical parameters associated
        /// with a series should be applied or not.
        /// </summary>
        public bool ShowSeriesTechnicalParameters
        {
            get { return this._ShowSeriesTechnicalParameters.Value; }
            set { this._ShowSeriesTechnicalParameters.Value = value; }
        }

        /// <summary>
        /// Gets a technical parameters for
        /// the technical study.
        /// </summary>
        public NotifyingReadOnlyObservableCollection<TechnicalParameterDisplayObject>
        TechnicalParameters
        {
            get { return _technicalParameter.Value; }
        }

        #endregion
    }
}
