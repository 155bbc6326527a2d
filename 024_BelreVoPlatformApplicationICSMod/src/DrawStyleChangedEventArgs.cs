/*
 * Carries what changed when a series' draw style changes: the channel id, the new style and the
 * index flag, plus collections of related names, data source ids by role and data objects to add.
 */
using System;
using System.Collections.Generic;
using BelreVo.Platform.Application.ICS.Model.FdsChart;

namespace BelreVo.Platform.Application.ICS.Model
{
   public sealed class DrawStyleChangedEventArgs : EventArgs
   {
      public IEnumerable<AddFdsChartDataObjectParameters> AddDataObjectParametersCollection { get; private set; }

      public IEnumerable<KeyValuePair<string, string>> DrawStyleRoleToDataSourceIdCollection { get; private set; }

      public IEnumerable<string> AdditionalDataParents { get; private set; }

      public IEnumerable<string> AdditionalChildren { get; private set; }

      public IcsDrawStyle DrawStyle { get; private set; }
      public int SeriesDataChannelId { get; private set; }
      public bool IsTreatAsIndex { get; private set; }

      /// <summary>
      /// Each sequence is copied into a new list, so changes the caller later makes to its own
      /// collections don't reach handlers; a null sequence makes the List constructor throw
      /// ArgumentNullException. Setters are private, so the values are fixed after this.
      /// </summary>
      public DrawStyleChangedEventArgs(int seriesDataChannelId, IcsDrawStyle drawStyle, bool isTreatAsIndex,
                                       IEnumerable<string> additionalChildren, IEnumerable<string> additionalDataParents,
                                       IEnumerable<KeyValuePair<string, string>> dataSourceIdByRole,
                                       IEnumerable<AddFdsChartDataObjectParameters> addDataObjectParams)
      {
         SeriesDataChannelId = seriesDataChannelId;
         DrawStyle = drawStyle;
         IsTreatAsIndex = isTreatAsIndex;
         AdditionalChildren = new List<string>(additionalChildren);
         AdditionalDataParents = new List<string>(additionalDataParents);
         DrawStyleRoleToDataSourceIdCollection = new List<KeyValuePair<string, string>>(dataSourceIdByRole);
         AddDataObjectParametersCollection = new List<AddFdsChartDataObjectParameters>(addDataObjectParams);
      }
   }
}
