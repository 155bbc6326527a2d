/*
 * Declares the data one series exposes: its ticker, id name, frequency both as set and as
 * resolved, an index value, and separate date, close, high, low, volume and return vectors. Two
 * methods take a data request group, one to queue fetches into it and one to update from it.
 */
using System;
using System.Collections.Generic;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
using BelreVo.Platform.Application.ICS.Model.Perquency;
using log4net;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource;
using BelreVo.Platform.Application.ICS.Model.DataDefinition;

namespace BelreVo.Platform.Application.ICS.Model.PcmHelpers
{
    public interface IPcmSeriesData
    {
        String Ticker { get; }

        String IdName { get; }

        /// <summary>
        /// Settable, unlike SeriesFrequencySetting, so the resolved value can be written while the
        /// series' own setting stays read-only here.
        /// </summary>
        FrequencySetting ResolvedFrequency { get; set; }

        FrequencySetting SeriesFrequencySetting { get; }

        Double IndexValue { get; }

        IList<DataPoint> DateDataVector { get; }

        IList<DataPoint> CloseDataVector { get; }

        IList<DataPoint> HighDataVector { get; }

        IList<DataPoint> LowDataVector { get; }

        IList<DataPoint> VolumeDataVector { get; }

        IList<DataPoint> ReturnDataVector { get; }

        ICS_Series Series { get; }

        void QueueDataFetch(DataRequestGroup fqlRequests);

        void UpdateData(DataRequestGroup fqlRequests);
    }
}
