using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Interop.WelleDorUnicode;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.FetcherCache.TickerMetadata;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib;
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml;
using BelreVo.Platform.Application.ICS.Model.Benchmarks;
using BelreVo.Platform.Application.ICS.Model.Property;
using log4net;

namespace BelreVo.Platform.Application.ICS.Model
{
	public abstract partial class ICS_Chart : ICS_Object, ISingleDimensionAttributes
	{
		private void StatsDisplayTypeChanged(StatsDisplayType oldType, StatsDisplayType newType)
		{
			if (oldType == newType)
			{
				return;
			}

			var attributes = new List<General.ChartAttribute>();
			// The old mode's stats are removed before the new mode's are set. All changes build up
			// in one attribute list that is sent to the chart in a single batch at the end.
			switch (oldType)
			{
				case StatsDisplayType.None:
				{
					break;
				}
				case StatsDisplayType.FirstSeries:
				{
					foreach (var plot in Plots)
					{
						plot.RemoveFdsStats(LabelPos, ref attributes);
					}

					break;
				}
				case StatsDisplayType.AllSeries:
				{
					// The per-series removal runs only when no chart-level stats legend was
					// removed.
					if (!RemoveChartFdsStatsLegend(ref attributes))
					{
						foreach (var plot in Plots)
						{
							foreach (var series in plot.Series)
							{
								series.RemoveFdsStats(ref attributes);
							}
						}
					}

					break;
				}
				default:
					{
						throw new ArgumentOutOfRangeException(nameof(oldType));
					}
			}

			switch (newType)
			{
				case StatsDisplayType.None:
				{
					break;
				}
				case StatsDisplayType.FirstSeries:
				{
					foreach (var plot in Plots)
					{
						plot.SetFdsStats(LabelPos, ref attributes);
					}

					break;
				}
				case StatsDisplayType.AllSeries:
				{
					// Per-series stats are set only when the chart-level stats legend could not be
					// set.
					if (!SetChartFdsStatsLegend(ref attributes))
					{
						foreach (var plot in Plots)
						{
							foreach (var series in plot.Series)
							{
								series.SetFdsStats(ref attributes);
							}
						}
					}

					break;
				}
				default:
					throw new ArgumentOutOfRangeException(nameof(newType));
			}

			this._state.GetChart().SetBatchAttributes(attributes);
		}

		/// <summary>
		/// Handles changes in the position property of the ALVATEC Stats
		/// </summary>
		/// <param name="oldPos"> Old Position </param>
		/// <param name="newPos"> New Position </param>
		private void LabelPositionChanged(LabelPosition oldPos, LabelPosition newPos)
		{
			// Position only matters for the ALVATECStats mode. Other modes ignore label position
			// changes.
			if (this.StatsDisplayMode != StatsDisplayType.FirstSeries)
			{
				return;
			}

			if (oldPos == newPos)
			{
				return;
			}

			var attributes = new List<General.ChartAttribute>();
			foreach (var plot in Plots)
			{
				// Remove at the old position before setting at the new one, so the stats are
				// placed at the new location only.
				plot.RemoveFdsStats(oldPos, ref attributes);
				plot.SetFdsStats(newPos, ref attributes);
			}

			this._state.GetChart().SetBatchAttributes(attributes);
		}

		/// <summary>
		/// Adds the comparison series identified by the comparison tickers to the primary series.
		/// </summary>
		/// <param name="primarySeries"> The primary series to add comps. </param>
		/// <param name="compTickers"> A list of comparison tickers.</param>
		/// <returns> The successfully added comparison series.</returns>
		public IEnumerable<ICS_CompSeries> AddCompToSeries(ICS_Series primarySeries, IList<string> compTickers)
		{
			Contract.Requires(primarySeries != null);
			Contract.Requires(compTickers != null);

			IEnumerable<ICS_CompSeries> indexList;
			var plot = GetParentPlot(primarySeries.Name);

			// Return an empty list, with nothing changed, when the series cannot take comps, has
			// no parent plot, or no tickers are given.
			if (!primarySeries.IsComparable || plot == null || !compTickers.Any())
			{
				indexList = new List<ICS_CompSeries>(0);
				return indexList;
			}

			indexList = primarySeries.AddComp(compTickers);

			// For performance reason's HP-19979: Limit the number of batches (add comps) from N series x M comps to N when adding series proper.
			using (plot.GetBatchSeriesCollectionChangeScopeGuard())
			{
				foreach (var compSeries in indexList)
				{
					_deprecatedCompDictionaryDoNotUse[compSeries.Name] = compSeries;
					// The colour number comes from the plot the comp is added to, so comps on
					// different plots are numbered separately.
					var compSeriesNumber = compSeries.GetNextSeriesNumber(plot.Name);
					compSeries.SetSeriesAutoColorIndex(compSeriesNumber);
					plot.AddChild(compSeries);
					_state.GetChart().SetChild(plot.Name, compSeries.Name, ChildFlags.CHILD_NO_FLAGS);
					_state.GetChart().SetAttributes(
						compSeries.Name,
						SetFlags.SET_BATCH_FLAG | SetFlags.SET_NO_FLAGS,
						compSeries.ObjectAttributes.GetBuildAttributes());
					_state.GetChart().SetAttributes(
						compSeries.Name,
						SetFlags.SET_BATCH_FLAG | SetFlags.SET_NO_FLAGS,
						compSeries.ObjectAttributes.GetUserAttributes());

					// Only add comp data that is not null and not already present
					var newData =
						compSeries.DataGroup.DataSet.Where(
							data => data != null && !this.DataExists(data));

					_icsDataObjects.AddRange(newData);

					// A comp on a plot that has both user axes is moved to both axes.
					if (_state.UserBothAxesPresent(plot.Name) > 0)
					{
						//FB-228097 by default series can have left axis (as they are just primary series and the comp series will inherit the same axis as its primary) or center axis 
						compSeries.TempChangeAxisToBoth();
					}
					compSeries.AddCompAnnotations();
					compSeries.AddCompDrawingToolsToChart(true);
				}
			}

			if (plot.EffectiveDataModeInfo.DataModeSelection == PlotDataModeOptions.IndexComps)
			{
				// If adding comparisons in Index On Comp mode the primary series will be updated in the update fql request (BottomUp or FetchFql)
				// it would be wasteful to redraw the entire chart in index mode only for the ticker to change to some number just before data is received
				plot.ApplyIndexModeForIndexOnCompMode();
			}

			return indexList;
		}

		/// <summary>
		/// Add the specified Comparison Series to the plots.
		/// </summary>
		/// <param name="comps"> the comparison series to add </param>
		/// <returns> the added comparison series </returns>
		protected IEnumerable<ICS_CompSeries> AddComps(IList<string> comps)
		{
			// Capacity assumes every ticker is added to every series.
			var compSeriesAdded = new List<ICS_CompSeries>(comps.Count * this.SeriesObjects.Count);
			if (!comps.Any())
			{
				return compSeriesAdded;
			}

			// Ticker metadata fetches are queued before any series is created.
			this._state.ServiceProvider.GetServiceOrThrow<TickerMetadataCache>().QueueTickerMetadataFetchJobs(comps);

			// defer update plots for better performance (jump from batched updates n*m to batched updates m)
			this.Plots.ForEach(p => p.BeginBatchSeriesCollectionChange());
			// Take a snapshot, since adding comps changes the series collection being enumerated.
			var seriesObjects = this.SeriesObjects.Where(s => s.IsPlotEnumerable).ToList(); // add is throwing invalidoperation while change enumerable status, create a new list
			foreach (var series in seriesObjects)
			{
				var newCompSeries = this.AddCompToSeries(series, comps).ToList();
				compSeriesAdded.AddRange(newCompSeries);
				newCompSeries.ForEach(compSeries =>
					{
						compSeries.UpdateTooltip();
						series.UpdateTooltip();
					});
				_state.GetStyleset().UpdateCrosshairsTooltip();
			}

			this.Plots.ForEach(p => p.EndBatchSeriesCollectionChange());

			return compSeriesAdded;
		}

		/// <summary>
		/// Removes the list of comps/tickers from all plots in the chart.
		/// </summary>
		/// <param name="comps"> the tickers to remove </param>
		/// <param name="refresh"> True to refresh the chart with the updated comps </param>
		/// <param name="removalType"> Specifies why the tickers are being removed so everything gets removed appropriately. </param>
		protected void RemoveComps(IList<string> comps, bool refresh, TickersChangedRemovalType removalType)
		{
			if (!comps.Any())
			{
				return;
			}

			// None is rejected only when there is something to remove. An empty list returns early
			// before this check.
			if (removalType == TickersChangedRemovalType.None)
			{
				throw new InvalidOperationException("TickersChangedRemovalType cannot be None when removing Comparison Series.");
			}

			// Comp overrides are kept only when a ticker itself is being removed.
			bool preserveCompOverrides = removalType == TickersChangedRemovalType.TickerRemoval;

			bool removedPlotComps = false;
			var plotNamesRemovedFrom = new HashSet<string>();

			// defer update plots for better performance (jump from batched updates n*m to batched updates m)
			this.Plots.ForEach(p => p.BeginBatchSeriesCollectionChange());

			var seriesObjects = this.SeriesObjects.Where(s => s.IsPlotEnumerable).ToList(); // RemoveCompsFromSeries is throwing invalidoperation while change enumerable status, create a new list
			foreach (var series in seriesObjects)
			{
				removedPlotComps |= this.RemoveCompsFromSeries(series, comps, plotNamesRemovedFrom, preserveCompOverrides);
			}

			Plots.ForEach(p => p.EndBatchSeriesCollectionChange());

			// Renumber only plots that actually lost a comp. Their colours are reassigned from
			// each series' stored number.
			this.RenumberSeries(plotNamesRemovedFrom.ToList());

			if (removedPlotComps && refresh)
			{
				// Request, execute, then process the attribute updates, in that order, so
				// processing sees the fetched results.
				var fqlRequests = new DataRequestGroup();
				this.RequestAttributePropsUpdate(fqlRequests, true);
				this._state.DataFetcher.Execute(fqlRequests);
				this.ProcessAttributePropsUpdate(fqlRequests, true);
				_state.GetStyleset().UpdateCrosshairsTooltip();
				_state.GetIcsChart().RaiseChartEvent(new RefreshALVATECChart());
			}
		}

		private bool RemoveCompsFromSeries(ICS_Series series, IEnumerable<string> comps, ICollection<string> plotNamesRemovedFrom, bool preserveCompOverrides)
		{
			Contract.Requires(series != null);
			Contract.Requires(comps != null);
			Contract.Requires(plotNamesRemovedFrom != null);

			if (!series.IsComparable || !comps.Any())
			{
				return false;
			}

			var plot = GetParentPlot(series.Name);

			if (plot == null)
			{
				return false;
			}

			var plotName = plot.Name;

			var removedComps = series.RemoveComps(comps.ToList(), preserveCompOverrides, false);

			using (plot.GetBatchSeriesCollectionChangeScopeGuard())
			{
				foreach (var removedComp in removedComps)
				{
					// The plot name is added once for each removed comp. The set removes the
					// duplicates.
					plotNamesRemovedFrom.Add(plotName);
					plot.RemoveChild(removedComp);
				}
			}

			// This runs even when no comps were removed, whenever the plot is in IndexOnComp mode.
			if (plot.EffectiveDataModeInfo.DataModeSelection == PlotDataModeOptions.IndexComps)
			{
				// If removing comparisons in Index On Comp mode the primary series will be updated in the update fql request (BottomUp or FetchFql)
				// it would be wasteful to redraw the entire chart in index mode only for the ticker to change  just before data is received
				plot.ApplyAbsoluteModeForIndexOnCompMode();
			}

			return removedComps.Any();
		}

		///Go through each series and Comparison series in the base chart and recalculate and reapply each color number
		///for the given plots.
		internal void RenumberSeries(List<string> plotsToRecalculateSeriesColorNumbers)
		{
			foreach (var series in this.SeriesObjects)
			{
				var seriesName = series.Name;
				var currentPlot = GetParentPlot(seriesName);
				if(currentPlot != null)
				{
					var plotName = currentPlot.Name;
					//We don't have the Plots moved so first thing we need is to check if this series needs to be renumbered.
					var index = series.GetMyStoredSeriesNumber(plotName);
					// A stored number of -1 or less means there is nothing to reapply.
					if (index > -1)
					{
						for (int i = 0; i < plotsToRecalculateSeriesColorNumbers.Count; i++)
						{
							if (plotName == plotsToRecalculateSeriesColorNumbers[i])
							{
								series.SetSeriesAutoColorIndex(index);
							}
						}
					}
				}
			}

			// Comps are renumbered after all primary series, using the same stored-number rule.
			foreach (var comp in this.SeriesObjects.SelectMany(s => s.GetComps()))
			{
				var currentPlot = GetParentPlot(comp.Name);
				if(currentPlot != null)
				{
					var plotName = currentPlot.Name;
					var index = comp.GetMyStoredSeriesNumber(plotName);
					for (int i = 0; i < plotsToRecalculateSeriesColorNumbers.Count; i++)
					{
						if (plotName == plotsToRecalculateSeriesColorNumbers[i] && index > -1)
						{
							comp.SetSeriesAutoColorIndex(index);
						}
					}
				}
			}
		}

		/// <summary>
		/// Removes all comp series from the chart from ALVATEC Chart. Used before re-add comp series from v2.
		/// </summary>
		protected void RemoveCompsFromAlvatecChart()
		{
			// Snapshot the comps before deleting objects from the chart.
			foreach (ICS_CompSeries comp in this.SeriesObjects.SelectMany(s => s.GetComps()).ToList())
			{
				this._state.GetChart().DeleteObject(comp.Name, DeleteFlags.DELETE_WITH_CHILD_FLAG);
				comp.RemoveCompDrawingToolsFromChart();
			}
		}

		/// <summary>
		/// Add all comp series to the ALVATEC Chart. Used to re-add comp series from v2.
		/// </summary>
		protected void AddCompsToChart()
		{
			foreach (ICS_CompSeries comp in this.SeriesObjects.SelectMany(s => s.GetComps()).ToList())
			{
				comp.AddCompDrawingToolsToChart(false);
			}
		}

		public ICS_CompSeries GetCompSeriesFromName(string name)
		{
			return this.SeriesObjects.SelectMany(s => s.GetComps()).FirstOrDefault(c => c.Name == name);
		}

		internal bool RemoveChartLevelCompData(IEnumerable<string> compNamesForRemoval)
		{
			Contract.Requires(compNamesForRemoval != null);
			var removedData = false;
			var removalIndices = new List<int>();
			// use hashset for faster performance
			var removalData = new HashSet<ICS_Data>();
			foreach (var compName in compNamesForRemoval)
			{
				ICS_CompSeries compSeries;
				// Null, empty or unknown names are skipped and do not mark anything as removed.
				if (string.IsNullOrEmpty(compName) || !_deprecatedCompDictionaryDoNotUse.TryGetValue(compName, out compSeries))
				{
					continue;
				}

#pragma warning disable CS0612 // Type or member is obsolete
				this.RemoveSeriesAnnotations(compName, true);
				// Data is collected into a set, so data shared by several comps is removed and
				// disposed only once.
				if (compSeries != null)
				{
					foreach (ICS_Data data in compSeries.DataGroup.DataSet.Where(data => data != null))
					{
						// Check for comp removal should only take place in one of the plots currently sharing the comp
						// If used via ChartData.Remove than it will dispose all comp series that are no longer present
						// If using ChartData.RemoveRange, than it will dispose chart comps and pass up any plot specific
						// comp data for disposal up to the plot
						removalData.Add(data);
					}
				}
#pragma warning disable CS0612 // Type or member is obsolete
				this._deprecatedCompDictionaryDoNotUse.Remove(compName);
				removedData = true;
			}

			for (int i = 0; i < _icsDataObjects.Count; i++)
			{
				if (removalData.Contains(_icsDataObjects[i]))
				{
					removalIndices.Add(i);
				}
			}

			// remove the prepared locations in data collection in order from largest to smallest
			// this is important when removing from a list
			removalIndices.Sort();
			// Remove from the highest index down so earlier removals do not shift indices still
			// waiting to be removed. For example, removing indices 2 and 5 from the front would
			// leave the item at 5 sitting at 4.
			for (int i = removalIndices.Count - 1; i >= 0; i--)
			{
				// remove data from the specified location, this way when the ICS_Data is disposed of
				// it does not remove chart data level data
				// even though events are not raised on primitive RemoveAt, but removing items
				// outside of chart data collection would be assume needing to remove from
				// ICS_Chart level.
				_icsDataObjects.RemoveAt(removalIndices[i]);
			}

			// Dispose only after the items are out of _icsDataObjects. Each data item is disposed
			// once because removalData is a set, even if several comps shared it.
			foreach (var data in removalData)
			{
				data.Dispose();
			}

			return removedData;
		}

		/// <summary>
		/// The chart should override this method and handle all updating relating to individual
		/// comp series additions and/or removals.
		/// </summary>
		protected virtual void UpdateCompSeries()
		{
			// Comps are added for every non-primary graphed identifier.
			this.AddComps(this.IDManager.NonPrimaryGraphedIdentifiers.ToList());
		}

		private void HandleComparisonSeriesForReplacedSeries(ICS_Series replacedSeries)
		{
			// A series that can take comps gets them re-added. Otherwise all of its comps are
			// removed.
			if (replacedSeries.IsComparable)
			{
				this.UpdateCompSeries();
			}
			else
			{
				replacedSeries.RemoveAllComps(true, true);
			}
		}
		
		/// <summary>
		/// Indicates if the chart is in "Graph All" mode. This is meant for internal diagnostics.
		/// </summary>
		/// <param name="isGraphAllMode"> True if the chart is in graphAll mode, false otherwise. </param>
		public virtual void SetIsGraphAllMode(bool isGraphAllMode)
		{
			this.IDManager.IsGraphAllMode = isGraphAllMode;
		}

		/// <summary>
		/// Returns whether the chart is in "Graph All" mode. This is meant for internal diagnostics.
		/// </summary>
		public bool GetIsGraphAllMode()
		{
			return this.IDManager.IsGraphAllMode;
		}

		internal override void RequestAttributePropsUpdate(DataRequestGroup fqlRequsts, bool updateChildren)
		{
			RequestAttributePropertyUpdate(fqlRequsts, updateChildren);
		}

		internal override void ProcessAttributePropsUpdate(DataRequestGroup fqlRequests, bool updateChildren)
		{
			ProcessAttributePropertyUpdate(fqlRequests, updateChildren);
		}

		/// <summary>
		/// Enumerates the <see cref="AlvatecChartProperty"/> referenced objects.
		/// </summary>
		/// <param name="property"> The property for which to enumerate references objects. </param>
		/// <param name="countChildren"> Whether children should also be counted. </param>
		internal List<ICS_Object> GetPropertyReferencedObjects(FdsChartProperty property, bool countChildren)
		{
			var objectReferenceList = new List<ICS_Object>();

			if (countChildren)
			{
				ApplyActionOnAllNonNullPlots(plot => objectReferenceList.AddRange(plot.GetPropertyReferencedObjects(property, true)));
			}

			if (this.ObjectAttributes.IsPropertyReferenced(property))
			{
				objectReferenceList.Add(this);
			}

			return objectReferenceList;
		}


		internal void ReparseProperties()
		{
			ApplyActionOnAllNonNullPlots(plot => plot.ReparseProperties());

			this.ObjectAttributes.ReparseProperties();
		}

		internal void ReplaceV1CompSeriesPropertiesWithV2()
		{
			ApplyActionOnAllNonNullPlots(plot => plot.ReplaceV1CompSeriesPropertiesWithV2());

			this.ObjectAttributes.ReplaceV1CompSeriesPropertiesWithV2();
		}

		private void RequestAttributePropertyUpdate(DataRequestGroup fqlRequests, bool updateChildren)
		{
			if (updateChildren)
			{
				ApplyActionOnAllNonNullPlots(plot => plot.RequestAttributePropsUpdate(fqlRequests, true));
			}

			this.ObjectAttributes.RequestUpdate(fqlRequests);
		}

		private void ProcessAttributePropertyUpdate(DataRequestGroup fqlRequests, bool updateChildren)
		{
			ProcessAttributePropertyUpdateHelper(fqlRequests, updateChildren);
		}

		private void ProcessAttributePropertyUpdateHelper(DataRequestGroup fqlRequests, bool updateChildren)
		{
			if (updateChildren)
			{
				ApplyActionOnAllNonNullPlots(plot => plot.ProcessAttributePropsUpdateHelper(fqlRequests, true));
			}

			this.ObjectAttributes.ProcessUpdate(fqlRequests);
		}

		/// <summary>
		/// Null entries in Plots are skipped by every ApplyActionOnAllNonNullPlots call.
		/// </summary>
		private IEnumerable<ICS_Plot> NonNullPlotChildren => this.Plots.Where(plotChild => plotChild != null);

		/// <summary>
		/// Ensures that the parent reference of all child plots is set.
		/// </summary>
		internal void EnsurePlotsParentReferenceIsSet()
		{
			ApplyActionOnAllNonNullPlots(plot => plot.Parent = this);
		}

		private void ApplyActionOnAllNonNullPlots(System.Action<ICS_Plot> action)
		{
			foreach (var plotChild in NonNullPlotChildren)
			{
				action(plotChild);
			}
		}

		public EndOfLineLabelsType EndOfLineLabelsMode
		{
			get => this._endOfLineLabelsMode.Value;
			set => this._endOfLineLabelsMode.Value = value;
		}

		private void OnEndOfLineLabelsModeChange(object sender, ValueChangedEventArgs<EndOfLineLabelsType> args)
		{
			// Drawing tool series ignore the end-of-line label mode.
			foreach (var series in GetAllSeries())
			{
				if (!series.SeriesMenuInfo.IsDrawingTool)
				{
					series.OnChartEndOfLineLabelsChange(args.NewValue);
				}
			}
		}

		public StatsDisplayType StatsDisplayMode
		{
			get => this._statsDisplayMode.Value;
			set => this._statsDisplayMode.Value = value;
		}

		public LabelPosition LabelPos
		{
			get => this._labelPos.Value;
			set => this._labelPos.Value = value;
		}

		protected bool UpdateWhenAlvatecChartXmlRequiresCorrectionDueToMissingAlvatecChartSeriesChildren(string xml)
		{
			Contract.Requires(xml != null);

			// Only the first series that is UI-managed and missing its x or y child triggers
			// Update. The loop returns right after, so one Update covers the whole chart.
			foreach (Series alvatecChartSeries in IcsParser.Instance.ParseChart(xml).Series)
			{
				var seriesName = alvatecChartSeries.Name;
				ICS_Series series = this.GetSeries(seriesName);
				if (series?.IsManagingFdsChartDataInUI == true && this.IsAlvatecChartSeriesMissingPrimaryChildren(alvatecChartSeries))
				{
					this.Update();
					return true;
				}
			}

			return false;
		}

		protected string CorrectAlvatecChartXmlWithMissingAlvatecChartSeriesChildren(string xml)
		{
			Contract.Requires(xml != null);

			ChartDocument chartDocument = IcsParser.Instance.ParseChart(xml);
			// Stays true unless at least one series was repaired. In that case the original string
			// is returned unchanged and the document is never re-serialized.
			bool chartHasMissingDataOrChildren = true;
			foreach (Series alvatecChartSeries in chartDocument.Series)
			{
				var seriesName = alvatecChartSeries.Name;
				ICS_Series series = this.GetSeries(seriesName);

				if (series?.IsManagingFdsChartDataInUI == true && this.IsAlvatecChartSeriesMissingPrimaryChildren(alvatecChartSeries))
				{
					IcsDrawStyle drawStyle = series.ActiveDrawStyle;

					var roleMap = series.TryGetDrawStyleRoleMapOrDefault(drawStyle);
					if (roleMap == null)
					{
						// A series with no role map for its active draw style is left as it is,
						// and the next series is checked.
						Log.WarnFormat("Series '{0}' did not have any draw style roles for active draw style '{1}'.", seriesName, drawStyle);
						continue;
					}

					var seriesChildData = chartDocument.Data.ToList();

					var drawStyleChildrenInOrder = drawStyle.DrawStyleCategory.GetChildrenForDrawStyleInOrder(roleMap);

					// The primary series gets the draw style children plus its unknown objects.
					// Series sharing its data get only the draw style children.
					this.CorrectAlvatecChartSeriesChildren(alvatecChartSeries, drawStyleChildrenInOrder.Union(series.UnknownFdsChartObjects).ToList());

					foreach (var otherSeriesParent in series.GetChildSeriesNamesSharingData())
					{
						// SingleOrDefault throws if two series share a name and yields null if
						// none matches. A null parent then fails the contract in
						// CorrectAlvatecChartSeriesChildren.
						Series otherAlvatecChartParent = chartDocument.Series.SingleOrDefault(s => s.Name == otherSeriesParent);
						this.CorrectAlvatecChartSeriesChildren(otherAlvatecChartParent, drawStyleChildrenInOrder);
					}

					// Add an empty data entry for every expected child id not already in the
					// document, so the repaired child references resolve. Empty ids and ids
					// already present are skipped.
					foreach (string id in drawStyleChildrenInOrder)
					{
						if (!string.IsNullOrEmpty(id) && !seriesChildData.Exists(d => d.Id == id))
						{
							seriesChildData.Add(new ChartData { Id = id });
						}
					}

					chartDocument.Data = seriesChildData;
					chartHasMissingDataOrChildren = false;
				}
			}

			if (chartHasMissingDataOrChildren)
			{
				return xml;
			}

			var xmlWritterSettings = ICS_Templatizer<ChartTemplate, ICS_Chart>.CreateDefaultXmlWritterSettings();
			using (var ms = new System.IO.MemoryStream())
			{
				using (var writer = System.Xml.XmlWriter.Create(ms, xmlWritterSettings))
				{
					chartDocument.ToXml().WriteTo(writer);
				}

				// Decode with the same encoding the writer used. The writer must be disposed first
				// so its buffered output is flushed into the stream.
				return xmlWritterSettings.Encoding.GetString(ms.ToArray());
			}
		}

		private bool IsAlvatecChartSeriesMissingPrimaryChildren(Series alvatecChartSeries)
		{
			Contract.Requires(alvatecChartSeries != null);

			var childIds = alvatecChartSeries.ChildIds;

			// A child list that is too short counts as missing, since ElementAtOrDefault yields
			// null past the end. An empty id also counts as missing.
			return
				// missing x or y
				string.IsNullOrEmpty(childIds.ElementAtOrDefault(FdsChartConstants.IndexOfSeriesXDimension)) ||
				string.IsNullOrEmpty(childIds.ElementAtOrDefault(FdsChartConstants.IndexOfSeriesYDimension));
		}

		private void CorrectAlvatecChartSeriesChildren(Series alvatecChartSeries, IList<string> expectedSeriesChildren)
		{
			Contract.Requires(alvatecChartSeries != null);
			Contract.Requires(expectedSeriesChildren != null);

			IList<string> childIds = alvatecChartSeries.ChildIds;

			var newChildren = new List<string>();
			// Walk to the longer of the two lists. An existing non-empty id always wins, and an
			// empty slot takes the expected id at the same index. Slots beyond both lists become
			// empty strings. For example, current ["a", "", ""] with expected ["x", "y"] gives
			// ["a", "y", ""].
			for (int i = 0; i < Math.Max(childIds.Count, expectedSeriesChildren.Count); i++)
			{
				var currentChildId = childIds.ElementAtOrDefault(i);
				var expectedChildId = expectedSeriesChildren.ElementAtOrDefault(i);

				var validChildId = currentChildId;
				if (string.IsNullOrEmpty(validChildId))
				{
					validChildId = expectedChildId ?? string.Empty;
				}

				newChildren.Add(validChildId);
			}

			alvatecChartSeries.ChildIds = newChildren;
		}
	}
}
