using System;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using BelreVo.Platform.Application.ICS.Model.Property;

namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions
{
    /// <summary>
    /// View model for an <see cref="IndexValueSource"/> that uses an index extracted from an absolute value.
    /// </summary>
    public class AbsoluteIndexValueSourceViewModel : IndexValueSourceViewModel
    {
        /// <summary>
        /// Name of the property which roots the value.
        /// </summary>
        public const string ValuePropertyName = @"Value";
        /// <summary>
        /// Held locally rather than bound to a model proxy; changes are reported through
        /// OnDataModePropertyChanged.
        /// </summary>
        readonly ObservableProperty<double> _Value;

        /// <summary>
        /// Value from which the index for this data source is extracted
        /// </summary>
        public double Value
        {
            get { return _Value.Value; }
            // Assigning goes through the observable property so the change handler below runs.
            set { _Value.Value = value; }
        }


        /// <summary>
        /// Constructs a view model for <see cref="AbsoluteIndexValueSource"/>.
        /// </summary>
        public AbsoluteIndexValueSourceViewModel(IServiceProvider services, double value) : base(services, PlotOptionsResources.AbsoluteIndexValueSourceLabel)
        {
            // Bind properties
            _Value = CreateProperty(ValuePropertyName, value);


            // Register for change notifications
            _Value.ValueChanged += ((s, e) => OnDataModePropertyChanged());

        }

    }
}
