using BelreVo.Platform.Application.ICS.General;
using System;
using System.Text;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Model.ChartTypes;
using log4net;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model.DrawStyles;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General.FetcherCache.TickerMetadata;

namespace BelreVo.Platform.Application.ICS.Model
{
	/// <summary>
	/// Price series whose draw style is driven by a draw style manager, so switching between
	/// absolute, indexed and relative views can change and later restore the style.
	/// </summary>
	public class ICS_PriceSeries : ICS_Series
	{
		private static readonly ILog Log = LogManager.GetLogger(typeof(ICS_PriceSeries));

		private readonly IDrawStyleManager _drawStyleManager;

		// Indicates we should copy AbsoluteDrawStyle back into DrawStyleManager when we switch to Relative
		private bool _copyAbsoluteDrawStyle;

		public override bool IsDoubleClickable { get { return true; } }

		internal ICS_PriceSeries(ICS_State state, IDataGroup dataGroup, string seriesName, IList<string> daAttrs,
			string label, SeriesInfo seriesInfo, IDrawStyleManager drawStyleManager, EndOfLineLabelsType endOfLineLabels)
			: base(state, dataGroup, seriesInfo, seriesName, daAttrs, label, endOfLineLabels, drawStyleManager.GetEffectiveDrawStyle())
		{
			_drawStyleManager = drawStyleManager;
		}
		
		// Index
		// --------------------------------------------------------------
		// Change the ICS_Data to OHLC Data and call the base class's
		// Index method to convert the data to index.

		/// <summary>
		/// Indexes this price series.  Change the ICS_Data to OHLC Data and call the base class's
		/// Index method to convert the data to index.
		/// </summary>
		/// <param name="plotName">Name of the plot.</param>
		/// <param name="forTemplate">If true, index for Template</param>
		public override void Index(string plotName, bool forTemplate = false)
		{
			if (IsHideInRelAndInd)
			{
				// Series flagged to hide in relative and indexed views are hidden and skip the
				// data-mode change entirely.
				Hide();
				return;
			}
			// The manager must be told the new data mode before the effective style is read,
			// otherwise the old mode's style is applied.
			_drawStyleManager.ChangeDrawStyleState(
				new ChangeDataModeDrawStyleStateAction(new DataModeWrapper(DataMode.IND_MODE)));

			// Make sure the ICS_Series objects that were parsed after the initial DrawStyleProperty parse get updated.
			base.ChangeDrawStyle(_drawStyleManager.GetEffectiveDrawStyle());
			// Base indexing runs after the style change so the data conversion uses the style now
			// in effect.
			base.Index(plotName, forTemplate);

			UpdateTooltip();
		}

		private bool TryGetRelativeModeCalculationType(out RelativeValueType relativeValueType)
		{
			var icsPlot = Parent as ICS_Plot;
			if (icsPlot == null)
			{
				// Required for the "else" to work.
				relativeValueType = RelativeValueType.UseIndexValueAndDate;
				return false;
			}

			relativeValueType = icsPlot.EffectiveDataModeInfo.RelativeInfo.ValueType;
			return true;
		}

		/// <summary>
		/// Updates the draw style user attribute in ObjectAttributes to match the effective draw style
		/// of the DrawStyleManager.
		/// </summary>
		private void SynchronizeDrawStyleManagerWithAttributeManager()
		{
			var drawStyle = _drawStyleManager.GetEffectiveDrawStyle();
			// The attribute holds the draw style as its integer value written as a string.
			var drawStyleString = drawStyle.GetFdsChartDrawStyleCastedToIntToString();
			ObjectAttributes.ChangeUserAttribute(FdsChartConstants.DrawStyle, drawStyleString);
		}

		/// <summary>
		/// See base class for description. Has side-effect that this is called on serialization, despite the semantics of
		/// exit.
		/// </summary>
		internal override void EnterSerializationMode()
		{
			base.EnterSerializationMode();
			// State change comes after the base call and is then mirrored into the attributes so
			// saved data matches the chart.
			_drawStyleManager.ChangeDrawStyleState(new EnterSerializationModeDrawStyleStateAction());

			// Serialization that occurs because of InitializeSingleDataWithKeyValuePair.
			// should statewise reflect what's currently on the chart if that chart happened to have been
			// serialized (aka, saved), in which case, it's attributemanager is up to date.
			SynchronizeDrawStyleManagerWithAttributeManager();
		}

		internal override void ExitSerializationMode()
		{
			if (_copyAbsoluteDrawStyle)
			{
				_copyAbsoluteDrawStyle = false;
			}

			// Leaving serialization resyncs the attributes and reapplies the effective style
			// before the base exit runs.
			_drawStyleManager.ChangeDrawStyleState(new ExitSerializationModeDrawStyleStateAction());

			SynchronizeDrawStyleManagerWithAttributeManager();

			base.ChangeDrawStyle(_drawStyleManager.GetEffectiveDrawStyle());
			base.ExitSerializationMode();
		}

		// Relative 
		// ------------------------------------------------------------
		// Calls the base class's Relative transform.
		// ------------------------------------------------------------
		public override void Relative(string plotName, bool bypassRevertToLine = false, bool forTemplate = false)
		{
			if (IsHideInRelAndInd)
			{
				Hide();
				return;
			}

			RelativeValueType relativeValueType;
			// Without a parent plot the relative calculation defaults to index value and date.
			if(!TryGetRelativeModeCalculationType(out relativeValueType))
			{
				relativeValueType = RelativeValueType.UseIndexValueAndDate;
			}

			_drawStyleManager.ChangeDrawStyleState(
				new ChangeDataModeDrawStyleStateAction(
					new DataModeWrapper(DataMode.REL_MODE, relativeValueType)));

			// Restore happens only when the caller bypasses the revert to line, the absolute style
			// needs more than one Y dimension, and the series has already been in relative once.
			if (bypassRevertToLine && 
				// Intuitively: When we CANNOT change to a line chart...
				_drawStyleManager.SelectedAbsoluteDrawStyle.DrawStyleCategory.YDimensions > 1 && 
				// Also, if it's the first time entering relative...
				_copyAbsoluteDrawStyle)
			{
				// Restore whatever the AbsoluteDrawStyle is back to the DrawStyleManager.
				_drawStyleManager.ChangeDrawStyleState(
					new ChangeDrawStyleStateAction(_drawStyleManager.SelectedAbsoluteDrawStyle));
			}
			// Set after the check, so the first entry to relative never triggers the restore.
			_copyAbsoluteDrawStyle = true;
			base.ChangeDrawStyle(_drawStyleManager.GetEffectiveDrawStyle());

			base.Relative(plotName, bypassRevertToLine, forTemplate);
			UpdateTooltip();
		}

		/// <summary>
		/// Absolutes the specified for template.
		/// </summary>
		/// <param name="forTemplate">If set to true then it's for template.</param>
		public override void Absolute(bool forTemplate = false)
		{
            // Unlike Index and Relative, the base transform runs first here and the draw style is
            // updated afterwards.
            base.Absolute(forTemplate);
            _drawStyleManager.ChangeDrawStyleState(
				new ChangeDataModeDrawStyleStateAction(
					new DataModeWrapper(DataMode.ABS_MODE)));
			base.ChangeDrawStyle(_drawStyleManager.GetEffectiveDrawStyle());
			UpdateTooltip();
			// This does not need to be in the base class because the base class does not have the capability
			// of  taking into account the current draw style when in absolute mode.
		}

		public override void RequestUpdate(bool updateChildren, DataRequestGroup fqlRequests)
		{
			// Clears any earlier failed-fetch state so the style is retried before new data is
			// requested.
			_drawStyleManager.ChangeDrawStyleState(new ResetFailedDrawStyleStateAction());

			// Pre-render.
			base.ChangeDrawStyle(_drawStyleManager.GetEffectiveDrawStyle());
			base.RequestUpdate(updateChildren, fqlRequests);
		}

		/// <summary>
		/// Determines whether the specified string is an OHLC data role.
		/// This method largely exists to detect the special role "" (the empty string) that is assigned to ICS_Data
		/// when upgrading from Line price chart to OHLC.
		/// </summary>
		/// <param name="role">The role.</param>
		/// <returns></returns>
		private static bool DoesUnknownRoleCorrespondToOHLC(string role)
		{
			// Any of these roles counts as OHLC-compatible, including the roles given to data
			// upgraded from a line price chart.
			return role.Equals(UnknownDrawStyleCategory.Instance.HighYDimensionRoleFromPriceUpgrade) ||
				role.Equals(UnknownDrawStyleCategory.Instance.LowYDimensionRoleFromPriceUpgrade) ||
				role.Equals(UnknownDrawStyleCategory.Instance.OpenYDimensionRoleFromPriceUpgrade) ||
				role.Equals(UnknownDrawStyleCategory.Instance.PrimaryRole);
		}

		private static bool DoesSingleDataHaveValidOHLCData(string drawStyleRole, ICS_Data data)
		{
			// A role passes only if it is OHLC, color, label or an upgrade role, and its data is
			// not an NA list.
			return (OpenHighLowCloseDrawStyleCategory.Instance.Roles.Contains(drawStyleRole) ||
				DrawStyleCategoryHelper.IsColorRole(drawStyleRole) ||
				DrawStyleCategoryHelper.IsLabelRole(drawStyleRole) ||
				DoesUnknownRoleCorrespondToOHLC(drawStyleRole)) &&
				!data.IsDataNaList();
		}

		private bool DoAllDataHaveValidOHLCData()
		{
			IDictionary<string, ICS_Data> roleToDataMap;
			// If no role map can be built for the active style, the data counts as invalid, which
			// leads to a failed fetch.
			if (TryGetDrawStyleRoleMap(ActiveDrawStyle, out roleToDataMap))
			{
				return roleToDataMap.All(
					roleToDataTuple => DoesSingleDataHaveValidOHLCData(roleToDataTuple.Key, roleToDataTuple.Value));
			}

			// Also reached for an empty-handed lookup; an empty map instead passes, since All over
			// no entries is true.
			return false;
		}

		/// <summary>
		/// This method overrides base. Called on FDS Fetch, Xml Load, List Load, "refresh" Rel/Ind.
		/// </summary>
		/// <param name="updateChildren"></param>
		/// <param name="fqlRequests"></param>
		public override void ProcessUpdate(bool updateChildren, DataRequestGroup fqlRequests)
		{
			base.ProcessUpdate(updateChildren, fqlRequests);
			// Comps will have been updated with this call.

			var ticker = GetTicker();

			if (!String.IsNullOrEmpty(ticker))
			{
				// Since we concatenate a ticker with only OHLC data, price could not have
				// possibly have been set because the data isn't there.
				// This could be considered to be within the state manager since the _drawStyleManager
				// is primarily dependent upon the state of the ActiveDrawStyle.
				if (GetDefaultPrimaryDataSource() == null)
				{
					Log.Error("Default primary ICS_Data object is null. Unable to update");
					// Stops before the draw style is validated, leaving the manager state
					// unchanged.
					return;
				}

				// The additional check here (and the similar check in ICS_PriceData.cs is done to make
				// sure we don't throw away valid data should we get a bad response after the
				// user requests a change below Price (like into line price or a simple line.
				if (OpenHighLowCloseDrawStyleCategory.Instance.CompatibleFdsChartDrawStyles.Contains(
					ActiveDrawStyle.FdsChartDrawStyle))
				{
					// Only OHLC-compatible styles are validated, so a bad response does not
					// discard data after switching to a line style.
					if (DoAllDataHaveValidOHLCData())
					{
						_drawStyleManager.ChangeDrawStyleState(new FetchSuccessDrawStyleStateAction());
					}
					else
					{
						_drawStyleManager.ChangeDrawStyleState(new FailedFetchDrawStyleStateAction());
						// Applies the fallback style, then processes the hierarchy again so the
						// data matches that style.
						base.ChangeDrawStyle(_drawStyleManager.GetEffectiveDrawStyle());
						// This is a second pass over the recently updated object
						// hierarchy which will allow the chart to be "fixed" to the previous
						// draw style that was being used that was considered "valid."
						base.ProcessUpdate(true, fqlRequests);
					}
				}
			}
		}

		public override void UpdateTooltip()
		{
			// Rebuilt from scratch on each call; every branch rebuilds from _tooltip, so rows
			// accumulate in order.
			_tooltip = "";
			StringBuilder tooltip = new StringBuilder();

			// Add company name and ticker (if “comparison mode”)
			if (m_Mode == DataMode.ABS_MODE)
			{
				// Company and ticker header appears only when comparisons exist.
				if (CompsManager.CompCount > 0)
				{
					StringBuilder sb = new StringBuilder(_tooltip);
					string companyName = _state
						.ServiceProvider
						.GetServiceOrThrow<TickerMetadataCache>()
						.GetMetadata(this.GetTicker())
						.CompanyName;

					sb.Append(companyName);
					sb.Append(" (");
					sb.Append(this.GetTicker());
					sb.Append(")\n");
					_tooltip = sb.ToString();
				}

				// Add “Last” row
				tooltip = new StringBuilder(_tooltip);
				// Last uses FDSLastY with dimension 0; the nested FDSProperty ties the index to
				// the crosshair position.
				tooltip.Append(String.Format("{0}: <FDSProperty name=\"{1}\" dimension=\"{2}\" object=\"{3}\" index=\"<FDSProperty name=\"FDSCrosshairIndex\" object=\"{3}\">\">\n",
					"Last", "FDSLastY", 0, this.Name));
				_tooltip = tooltip.ToString();

				// Add “Open/High/Low/Close” rows (if applicable)
				if (GetDefaultPrimaryDataSource() != null)
				{
					// Three or more data on the chart are treated as OHLC: Open is dimension 3,
					// High 1, Low 2, Close 0. Fewer gives a single Price row.
					if (DataOnFdsChart.ToList().Count >= 3)
					{
						// Always true here, as the enclosing branch already requires absolute
						// mode.
						if (m_Mode == DataMode.ABS_MODE)
						{
							tooltip = new StringBuilder(_tooltip);
							tooltip.Append(
								String.Format(
									"{0}: <FDSProperty name=\"{1}\" dimension=\"{2}\" object=\"{3}\" index=\"<FDSProperty name=\"FDSCrosshairIndex\" object=\"{3}\">\">\n",
									"Open", "FDSDataY", 3, this.Name));
							tooltip.Append(
								String.Format(
									"{0}: <FDSProperty name=\"{1}\" dimension=\"{2}\" object=\"{3}\" index=\"<FDSProperty name=\"FDSCrosshairIndex\" object=\"{3}\">\">\n",
									"High", "FDSDataY", 1, this.Name));
							tooltip.Append(
								String.Format(
									"{0}: <FDSProperty name=\"{1}\" dimension=\"{2}\" object=\"{3}\" index=\"<FDSProperty name=\"FDSCrosshairIndex\" object=\"{3}\">\">\n",
									"Low", "FDSDataY", 2, this.Name));
						}
						tooltip.Append(
							String.Format(
								"{0}: <FDSProperty name=\"{1}\" dimension=\"{2}\" object=\"{3}\" index=\"<FDSProperty name=\"FDSCrosshairIndex\" object=\"{3}\">\">\n",
								"Close", "FDSDataY", 0, this.Name));
						_tooltip = tooltip.ToString();
					}
					else
					{
						// Appends to the builder holding the Last row, which equals _tooltip at
						// this point.
						tooltip.Append(String.Format(
							"{0}: <FDSProperty name=\"{1}\" dimension=\"{2}\" object=\"{3}\" index=\"<FDSProperty name=\"FDSCrosshairIndex\" object=\"{3}\">\">\n",
							"Price", "FDSDataY", 0, this.Name));
						_tooltip = tooltip.ToString();
					}

				}

				if (CompsManager.CompCount > 0)
				{
					// add space before the description
					tooltip = new StringBuilder(_tooltip);
					tooltip.Append("\n");
					tooltip.Append(this.Description);
					tooltip.Append("\n");

					// Each comparison series adds its own tooltip text after this series'
					// description.
					foreach (ICS_CompSeries compSeries in CompsManager.GetComps())
					{
						tooltip.Append(compSeries.Tooltip);
					}
					_tooltip = tooltip.ToString();
				}
			}
			else
			{
				// Add tooltip for COMPS
				if (CompsManager.CompCount > 0)
				{
					// In relative or indexed mode with comparisons, the header is the description
					// and the row label is company name with ticker.
					tooltip = new StringBuilder(this.Description);
					tooltip.Append("\n");
					string row = "";
					StringBuilder info = new StringBuilder(_state
						.ServiceProvider
						.GetServiceOrThrow<TickerMetadataCache>()
						.GetMetadata(this.GetTicker())
						.CompanyName).Append(" (").Append(this.GetTicker()).Append(")");
					row = String.Format("{0}: <FDSProperty name=\"{1}\" dimension=\"{2}\" object=\"{3}\" index=\"<FDSProperty name=\"FDSCrosshairIndex\" object=\"{3}\">\">\n",
						info.ToString(), "FDSDataY", 0, this.Name);

					tooltip.Append(row);
					foreach (ICS_CompSeries compSeries in CompsManager.GetComps())
					{
						tooltip.Append(compSeries.Tooltip);
					}
					_tooltip = tooltip.ToString();
				}
				else
				{
					// With no comparisons the text is a lone Price row, as _tooltip was cleared at
					// the start.
					tooltip = new StringBuilder(_tooltip);
					tooltip.Append(String.Format("{0}: <FDSProperty name=\"{1}\" dimension=\"{2}\" object=\"{3}\" index=\"<FDSProperty name=\"FDSCrosshairIndex\" object=\"{3}\">\">\n",
						"Price", "FDSDataY", 0, this.Name));
					_tooltip = tooltip.ToString();
				}
			}
		}

		public override bool IsEditable { get { return true; } }
		public override bool IsPlotEnumerable { get { return true; } }
		
		public override FrequencySetting Frequency
		{
			get { return base.Frequency; }
			set
			{
				// The chart is null in the new ghost chart dialog; the frequency is still set so
				// the selection updates.
				var priceChart = _state.GetIcsChart() as ICS_PriceChart;
				// if we are in new ghost chart dialog then chart will be null.  
				// Still need to update selection so shouldn't interrupt command for null ICS_Price_Chart.
				if (priceChart != null)
				{
					// We are changing the frequency and the benchmark is no longer valid so need to invalidate.
					// Need to refetch the data because the benchmark data won't be in yet
					priceChart.PcmProcessor.NeedBenchmarkUpdate = true;
				}
				// The benchmark flag is raised before the base setter so the refetch includes
				// benchmark data.
				base.Frequency = value;
			}
		}
		
		public override void ChangeDrawStyle(IcsDrawStyle drawStyle)
		{
			Contract.Requires(drawStyle != null);
			// The base applies the style first, then the manager records it as the selected style
			// so later mode changes keep it.
			base.ChangeDrawStyle(drawStyle);
			_drawStyleManager.ChangeDrawStyleState(new ChangeDrawStyleStateAction(drawStyle));
		}

		public DrawStyleManagerInfo GetDrawStyleManagerSerialization()
		{
			return _drawStyleManager.GetSerializationObject();
		}
	}
}
