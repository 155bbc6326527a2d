namespace BelreVo.Platform.Application.ICS.Model
{
  using System;
  using System.Collections.Generic;
  using System.Diagnostics.Contracts;
  using Model.TechnicalParameters;
  using BelreVo.Platform.Application.ICS.Core;

  /// <summary>
  /// Groups the chart series that share one group id and one group-level technical parameter
  /// manager; the id is fixed at construction.
  /// </summary>
  public class ICS_SeriesGroup : ModelObject
  {
    public const string IdPropertyName = "Id";
    public const string SeriesPropertyName = "Series";

    private readonly ObservableProperty<string> _Id;
    private readonly ObservableCollectionProperty<ICS_Series> _Series;

    public GroupTechnicalParameterManager GroupTechnicalParameter { get; private set; }

    public string Id
    {
      get
      {
        return _Id.Value;
      }
    }

    public NotifyingReadOnlyObservableCollection<ICS_Series> Series
    {
      get
      {
        return _Series.Value;
      }
    }

    public ICS_SeriesGroup(string groupId, GroupTechnicalParameterManager groupTechParams)
    {
      Contract.Requires(groupTechParams != null);

      // A null id is rejected here because the id is stored as an observable property and never
      // changes afterwards.
      if (groupId == null)
        throw new ArgumentNullException("groupId");

      _Id = CreateProperty<string>(IdPropertyName, groupId);
      _Series = CreateCollection<ICS_Series>(SeriesPropertyName);

      GroupTechnicalParameter = groupTechParams;
    }

    /// <summary>
    /// Empties the group. The series keep their SeriesGroup; callers detach them first.
    /// </summary>
    public void Clear()
    {
      this._Series.Clear();
    }

    public void Add(ICS_Series series)
    {
      if (series == null)
        throw new ArgumentNullException("series");

      this._Series.Add(series);
    }

    /// <summary>
    /// Builds one adapter for the whole group: the first series that returns an adapter supplies
    /// the header, and every series contributes its data item.
    /// </summary>
    public ICS_Adapter GetAdapter(string ticker)
    {
      ICS_Adapter adapter = null;

      List<ICS_Adapter.Data> adapterItems = new List<ICS_Adapter.Data>();

      foreach (var series in this.Series)
      {
        // Only the first non-null adapter is kept; later series are still asked for their data
        // items so none are dropped.
        if (adapter == null)
          adapter = series.GetAdapter(ticker);

        var adapterData = series.GetAdapterDataItem(ticker);

        // Series with no data item for this ticker are skipped, so DataItems may be shorter than
        // Series or empty.
        if (adapterData != null)
          adapterItems.Add(adapterData);
      }

      // Returns null when no series produced an adapter, including an empty group; the collected
      // items are then discarded.
      if (adapter != null)
        adapter.DataItems = adapterItems;

      return adapter;
    }
  }
}
