/*
 * Declares the data-source layer for chart data. It defines two enums naming data operations and
 * update kinds, a group that exposes a set of ICS_Data, and a manager contract. The manager holds
 * a ticker and an absolute data item definition, takes intraday and series transformations, and
 * runs requested, processed and standalone updates. It raises events when its data or FQL items
 * change. Managers are disposable and are created by an internal factory from a parent ICS_Data
 * and an absolute definition.
 */
using System.Collections.Generic;
using BelreVo.Interop.WelleDorUnicode;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.Transformation;
using BelreVo.Platform.Application.ICS.Model.DataDefinition;
using BelreVo.Platform.Application.ICS.Model.SeriesMathandTransforms;
using BelreVo.Platform.Application.ICS.Model.Services;
using System;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data
{
    public enum DataOperationType
    {
        Replace = 0,
        Merge = 1,
        Append = 2
    }

    /// <summary>
    /// Every member has an explicit value from 0 to 4, so stored or compared numbers stay tied to
    /// the same member if the order changes.
    /// </summary>
    public enum DataSourceUpdatedType
    {
        UpdateExistingPoints = 0,
        MergeInto = 1,
        ReplaceLast = 2,
        ReplaceAll = 3,
        Append = 4
    }

    public interface IDataGroup
    {
        IEnumerable<ICS_Data> DataSet { get; }
    }

    public interface IDataSourceManager : IDisposable
    {
        string Ticker { get; }
        void SetTicker(string ticker);

        IDataItemDefinition AbsoluteDataItemDefinition { get; }

        IEnumerable<IIntradayTransformation> IntradayTransformations { get; }
        /// <summary>
        /// Intraday transformations are passed in as one sequence and read back through
        /// IntradayTransformations.
        /// </summary>
        void ApplyIntradayTransformation(IEnumerable<IIntradayTransformation> trans);

        void SetSeriesTransformations(IReadOnlySeriesTransformationsList seriesTransformations);
        /// <summary>
        /// RequestUpdate takes DataSourceParameter along with the request group, while
        /// ProcessUpdate and ProcessStandaloneUpdate take only the group.
        /// </summary>
        void RequestUpdate(DataRequestGroup fqlRequests, DataSourceParameter pars);
        void ProcessUpdate(DataRequestGroup fqlRequests);
        void ProcessStandaloneUpdate(DataRequestGroup fqlRequests);
        void CancelAllRealTimeSubscriptions();
        event EventHandler<DataSourceUpdatedEventArgs> DataSourceUpdated;
        event EventHandler<TransformationAppliedFqlUpdatedEventArgs> TransformationAppliedFqlItemUpdated;
        event EventHandler<SubstitutedFqlUpdatedEventArgs> SubstitutedFqlItemUpdated;
    }

    /// <summary>
    /// Being internal, the factory can be supplied only inside this assembly. Each manager it
    /// creates is tied to one parent ICS_Data and that parent's absolute definition.
    /// </summary>
    internal interface IDataSourceManagerFactory
    {
        IDataSourceManager CreateDataSourceManager(ICS_Data parentData, IDataItemDefinition absoluteDefinition);
    }
}
