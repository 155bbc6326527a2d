using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Attribute;

namespace BelreVo.Platform.Application.ICS.Model
{
    /// <summary>
    /// Represents an X- or Y-axis in a 2D representation of a plotted data series.
    /// </summary>
    public class IcsDataDimension : ModelObject
    {
        public enum DimensionSpecification
        {
            X,
            Y
        }

        private readonly ICS_Data _owner;
        private readonly String _fdsChartObjectName;
        private readonly DimensionSpecification _dimensionSpecification;
        private readonly ICS_State _state;
        private readonly AttributesManager _attributesManager;
        public static readonly string LabelPropertyName = "Label";
        private readonly ObservableProperty<string> _label;

        public IcsDataDimension(ICS_Data owner, ICS_State state, String fdsChartObjectName, DimensionSpecification dimensionSpecification)
        {
            Contract.Requires(owner != null);
            Contract.Requires(state != null);
            Contract.Requires(!string.IsNullOrEmpty(fdsChartObjectName));
            // The label starts as an empty string, never null.
            _label = CreateProperty(LabelPropertyName, string.Empty);

            _owner = owner;
            _state = state;
            _fdsChartObjectName = fdsChartObjectName;
            // The dispatcher is given an empty dispatch table, so no attribute names are routed to
            // this dimension.
            _attributesManager = new AttributesManager(state, owner, new AttributeDispatcher<IcsDataDimension>(this, new Dictionary<string, AttributeDispatchInfo<IcsDataDimension>>()));
            _dimensionSpecification = dimensionSpecification;
        }

        public String Name { get { return _fdsChartObjectName; } }

        public String Label
        {
            get { return _label.Value; }
            set
            {
                _label.Value = value;
                // Setting the label updates the observable value, the user attribute and, when the
                // state has a chart, raises a label change event for this dimension's name.
                ObjectAttributes.ChangeUserAttribute(FdsChartConstants.Label, value);
                //Ultimately, I want to remove this raising of the ChartEvent.  However, this core object depends too strongly on the state
                // to facilitate that right now.
                var chart = _state.GetIcsChart();
                if (null != chart)
                {
                    chart.RaiseChartEvent(new LabelChangeEventArgs(Name));
                }
            }
        }

        public AttributesManager ObjectAttributes
        {
            get { return _attributesManager; }
        }

        /// <summary>
        /// Returns empty string when it's not the default data, and x/y suffix are already known from the default series shortcut
        /// </summary> 
        public string GetShortcutName()
        {
            // Any name containing "Color" (ordinal, case-sensitive) gets no shortcut.
            if (Name.IndexOf("Color", StringComparison.Ordinal) >= 0)
            {
                // If the attribute name contains "Color", probably the shortcut is for semiotic. So return empty string
                return String.Empty;
            }

            // Only the default primary data of a non-drawing series gets a shortcut; everything
            // else returns an empty string.
            if (null == _owner.Parent)
            {
                return String.Empty;
            }

            var owner = _owner.Parent as ICS_Series;
            if (null == owner || owner is DrawingSeries)
            {
                return String.Empty;
            }

            if (_owner != owner.GetDefaultPrimaryDataSource())
            {
                // we don't need a shortcut name for dataset other than default dataset
                return String.Empty;
            }

            // The shortcut is the series mapping base name plus the axis letter, e.g. base "S1"
            // gives "S1X" or "S1Y".
            var seriesName = SeriesHelpers.GetSeriesMappingBaseName(owner, 0);

            switch (_dimensionSpecification)
            {
                case DimensionSpecification.X:
                    return seriesName + "X";
                case DimensionSpecification.Y:
                    return seriesName + "Y";
                default:
                    throw new InvalidOperationException("Invalid dimension specification detected.");
            }
        }
    }
}
