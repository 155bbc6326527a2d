/*
 * Gathers the model's small contracts. They cover child behavior driven from a parent, chart
 * properties, and chart data that requests and processes updates and returns scaled points. They
 * also cover drag-and-drop handlers, an internal resolution handler and attribute holder, template
 * variables, tenors, text changes and validity. The data contract repeats IDataSourceManager's
 * ticker, transformation and update calls, adds flags for updating children, and adds an event for
 * changed points.
 */
using System;
using System.Collections.Generic;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.Transformation;
using BelreVo.Platform.Application.ICS.Model.DataDefinition;
using BelreVo.Platform.Application.ICS.Model.Property.Definition;
using BelreVo.Platform.Application.ICS.Model.SeriesMathandTransforms;

namespace BelreVo.Platform.Application.ICS.Model
{
    /// <summary>
    /// Every member is a FromParent call. The Index, Relative and Absolute calls take an optional
    /// forTemplate flag that defaults to false.
    /// </summary>
    public interface ICompSeriesChildBehavior
    {
        void SetAxisFromParent(int axis, bool axisSelected, bool fromTemplate);
        void ChangeDrawStyleFromParent(IcsDrawStyle drawStyle);
        void UpdateIndividualFrequencyFromParent(FrequencySetting newFreq);
        void SetHideFromParent(bool value);
        void IndexFromParent(string plotName, bool forTemplate = false);
        void RelativeFromParent(string plotName, bool forTemplate = false);
        void AbsoluteFromParent(bool forTemplate = false);
        void HideFromParent();
        void UpdateRelativeInfoFromParent();
        void SetCurrencyFromParent(CurrencyInfo currencyCode);
        void SetCompositeWeightingFromParent(CompositeWeightingOptions compositeWeighting);
        void SetCompositeReturnsFromParent(CompositeReturnsOptions compositeReturns);
        void SetLabelFormatFromParent(string labelFormat);
    }

    public interface IFdsChartProperty
    {
        string Name { get; set; }
        string Formula { get; set; }
        FdsChartPropertyIdType IdType { get; set; }
        string CustomId { get; set; }
        bool IsDeletable();
    }

    public interface IIcsData
    {
        void SetTicker(string ticker);
        void ApplyIntradayTransformations(IEnumerable<IIntradayTransformation> trans);
        DataTypes GetDataTypes();
        /// <summary>
        /// Unlike the manager's versions, RequestUpdate and ProcessUpdate take an updateChildren
        /// flag, so the caller decides whether child data is included.
        /// </summary>
        void RequestUpdate(bool updateChildren, DataRequestGroup fqlRequests, DataSourceParameter pars);
        void ProcessUpdate(bool updateChildren, DataRequestGroup fqlRequests);
        void RunStandaloneUpdate(DataRequestGroup fqlRequests);
        void DisconnectFromDataSource();
        void SetSeriesTransformations(IReadOnlySeriesTransformationsList transformations);
        IEnumerable<DataPoint> GetScaledDataPoints();
        event EventHandler<DataPointsChangedEventArgs> DataPointsChanged;
        IEnumerable<DataPoint> GetScaledDataPointsFromIndex(int index);
        event EventHandler<TransformationAppliedFqlUpdatedEventArgs> TransformationAppliedFqlItemUpdated;
        event EventHandler<SubstitutedFqlUpdatedEventArgs> SubstitutedFqlItemUpdated;
        ICS_Object Parent { get; set; }
        string Type { get; }
    }

    public interface IMovableSeries
    {
        void SeriesMoved(SeriesDropEventArgs args);
    }

    public interface IReferenceLineSeries
    {
        bool HandleDrop(ReferenceLineDropEventArgs args);
    }

    internal interface IResolutionHandler
    {
        /// <summary>
        /// Returns a dictionary keyed by string, where each value maps metadata fields to untyped
        /// objects, so callers must cast each value to the type they expect.
        /// </summary>
        IDictionary<string, IDictionary<IdResolutionDao.MetadataField, object>> SubmitRequests(IEnumerable<ResolutionRequest> requests);
    }

    internal interface ISingleDimensionAttributes
    {
        AttributesManager ObjectAttributes { get; }
    }

    /// <summary>
    /// Variables are read by key and written globally by name. Alongside them, three settable
    /// context-relative dates hold the start, the adjusted start and the end.
    /// </summary>
    public interface ITemplateVariableState
    {
        string GetVariable(string key);
        void SetGlobalVariable(string varName, string value);
        ContextRelativeDate StartDate { get; set; }
        ContextRelativeDate AdjustedStartDate { get; set; }
        ContextRelativeDate EndDate { get; set; }
    }

    public interface ITenorStore
    {
        /// <summary>
        /// Tenors come back as untyped objects, so callers must know their actual type.
        /// </summary>
        IEnumerable<object> GetTenors();
    }

    internal interface ITextChanged
    {
        void TextChanged(string newText);
    }

    public interface IValidatable
    {
        /// <summary>
        /// Only a bool is returned, with no reason given when the result is false.
        /// </summary>
        bool IsValid();
    }
}
