using System;
using System.Collections.Generic;

namespace BelreVo.Platform.Application.ICS.General
{
    /// <summary>
    /// Base class for event arguments of events that occur on charts.
    /// </summary>
    public class ICS_ChartEventArgs : EventArgs
    {
    }

    /// <summary>
    /// Event arguments for an event that happens when data is updated
    /// </summary>
    public class DataUpdatedEventArgs : ICS_ChartEventArgs
    {
        /// <summary>
        /// The identifier of the data that is refreshed.
        /// </summary>
        public string DataName { get; private set; }

        /// <summary>
        /// Contructor for DataUpdatedEventArgs
        /// </summary>
        /// <param name="dataName">The identifier of the data that is refreshed.</param>
        public DataUpdatedEventArgs( string dataName )
        {
            DataName = dataName;
        }
    }

    /// <summary>
    /// Event arguments for an event that happens when data axis value is changed
    /// </summary>
    public class SeriesAxisChangedEventArgs : ICS_ChartEventArgs
    {
        /// <summary>
        /// The identifier of the series that has been moved to another axis
        /// </summary>
        public string SeriesName { get; private set; }

        /// <summary>
        /// Contructor for SeriesAxisChangedEventArgs
        /// </summary>
        /// <param name="seriesName">The name of the series that has been moved</param>
        public SeriesAxisChangedEventArgs( string seriesName )
        {
            SeriesName = seriesName;
        }
    }

    /// <summary>
    /// Event arguments for an event that happens when data is removed from a chart
    /// </summary>
    public class DataRemovedEventArgs : ICS_ChartEventArgs
    {
        /// <summary>
        /// The identifier of the data that is removed.
        /// </summary>
        public string DataName { get; private set; }

        /// <summary>
        /// Contructor for DataRemovedEventArgs
        /// </summary>
        /// <param name="dataName">The identifier of the data that is removed.</param>
        public DataRemovedEventArgs( string dataName )
        {
            DataName = dataName;
        }
    }

    /// <summary>
    /// Event arguments for an event that happens at the time a old data removal happens in a chart
    /// </summary>
    public class ChartUpdateBeginEventArgs : ICS_ChartEventArgs
    {
    }

    /// <summary>
    /// Event arguments for an event that happens at the time a chart is updated
    /// </summary>
    public class ChartUpdateFinshEventArgs : ICS_ChartEventArgs
    {
    }

    /// <summary>
    /// Raised when the label of a chart object changes; ObjectName identifies that object.
    /// </summary>
    public class LabelChangeEventArgs : ICS_ChartEventArgs
    {
        /// <summary>
        /// The identifier of the object whose label changed.
        /// </summary>
        public string ObjectName { get; private set; }

        /// <summary>
        /// Contructor for LabelChangeEventArgs
        /// </summary>
        /// <param name="objName">The identifier of the object whose label changed.</param>
        public LabelChangeEventArgs( string objName )
        {
            ObjectName = objName;
        }
    }

    /// <summary>
    /// Carries the chart attributes that were added or removed, as copies taken when the event is
    /// built.
    /// </summary>
    public class PropertiesAddOrRemovedEventArgs : ICS_ChartEventArgs
    {
        public IList<ChartAttribute> AddedOrRemovedAttrs { get; private set; }

        public PropertiesAddOrRemovedEventArgs( IList<ChartAttribute> addedOrRemoved )
        {
            // The attributes are deep-copied, so later changes to the caller's list or its
            // attributes do not show up in the event. A null list throws here.
            AddedOrRemovedAttrs = new List<ChartAttribute>( addedOrRemoved.Count );

            foreach( ChartAttribute attr in addedOrRemoved )
            {
                AddedOrRemovedAttrs.Add( ChartAttribute.DeepCopy(attr) );
            }
        }
    }

    /// <summary>
    /// Raised when a series gets a new currency; the code is stored exactly as given, with no check
    /// against the known currencies.
    /// </summary>
    public class SeriesCurrencyChangedArgs : ICS_ChartEventArgs
    {
        public string SeriesName { get; private set; }
        public string NewCurrencyCode { get; private set; }

        public SeriesCurrencyChangedArgs( string name, string currCode )
        {
            SeriesName = name;
            NewCurrencyCode = currCode;
        }
    }

    /// <summary>
    /// Event arguments for when something changes in the Series Menu.
    /// </summary>
    public class SeriesMenuChangedArgs : ICS_ChartEventArgs
    {
        /// <summary>
        /// Gets the name of the series that has been changed.
        /// </summary>
        public string SeriesName { get; private set; }

        /// <summary>
        /// Gets the SeriesMenuInfo describing what happened in the menu.
        /// </summary>
        public SeriesMenuInfo MenuInfo { get; private set; }

        /// <summary>
        /// Constructor for SeriesMenuChangedArgs
        /// </summary>
        /// <param name="seriesName">The name of the series the event occurred for.</param>
        /// <param name="menuInfo">The SeriesMenuInfo object describing the event.</param>
        public SeriesMenuChangedArgs( string seriesName, SeriesMenuInfo menuInfo )
        {
            SeriesName = seriesName;
            MenuInfo = menuInfo;
        }
    }

    /// <summary>
    /// Event arguments for when something changes in the Annotation Menu.
    /// </summary>
    public class AnnotationMenuChangedArgs : ICS_ChartEventArgs
    {
        /// <summary>
        /// The operation done on the annotation menu
        /// </summary>
        public enum Operation
        {
            /// <summary>
            /// Add annotation
            /// </summary>
            Add,
            /// <summary>
            /// remove annotation
            /// </summary>
            Remove
        }

        /// <summary>
        /// Gets the name of the parent of the annotation.
        /// </summary>
        public string ParentObjectName { get; private set; }

        /// <summary>
        /// Gets the index of the annotation that was selected.
        /// </summary>
        public int SelectedAnnot { get; private set; }

        /// <summary>
        /// Gets the operation done on the annotation menu.
        /// </summary>
        public Operation Op { get; private set; }

        /// <summary>
        /// Constructor for AnnotationMenuChangedArgs
        /// </summary>
        /// <param name="parentObjectName">The name of the parent object of the annotation.</param>
        /// <param name="op">operation</param>
        /// <param name="selectedAnnot">The index of the annotation that was selected.</param>
        public AnnotationMenuChangedArgs( string parentObjectName,
            Operation op, int selectedAnnot )
        {
            ParentObjectName = parentObjectName;
            // SelectedAnnot is an index of the annotation chosen in the menu, and is stored
            // without range checks.
            SelectedAnnot = selectedAnnot;
            Op = op;
        }
    }

    /// <summary>
    /// Carries no data; its type alone signals the event.
    /// </summary>
    public class RefreshALVATECChart : ICS_ChartEventArgs
    {
    }
}
