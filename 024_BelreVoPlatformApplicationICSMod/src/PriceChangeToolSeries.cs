using System;
using System.Collections.Generic;

using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Interop.WelleDor;

namespace BelreVo.Platform.Application.ICS.Model
{
	/// <summary>
	/// A drawing series showing the price change between two points
	/// </summary>
	public class PriceChangeToolSeries : TwoPointDrawingSeries, IValidatable
	{
		/// <summary>
		/// Constructor
		/// </summary>
		public PriceChangeToolSeries(ICS_State state, PriceChangeToolData data) :
			base(state, data, InternalDrawStyle)
		{
			// Runs in the constructor body, after the base constructor has received the shared
			// draw style.
			InitDrawingSeries();
		}

		/// <summary>
		/// Get the name of one Change tool
		/// </summary>
		public override string SingleToolName
		{
			get
			{
				System.Diagnostics.Contracts.Contract.Ensures(System.Diagnostics.Contracts.Contract.Result<string>() != null);
				return "Change Tool";
			}
		}

		/// <summary>
		/// Get the name of two or more Change tools
		/// </summary>
		public override string PluralToolName
		{
			get
			{
				System.Diagnostics.Contracts.Contract.Ensures(System.Diagnostics.Contracts.Contract.Result<string>() != null);
				return "Change Tools";
			}
		}

		/// <summary>
		/// Update the model data by requesting data to be fetched
		/// </summary>
		/// <param name="updateChildren">True if the children need updating as well, false if not</param>
		/// <param name="fqlRequests">The request object to use to fetch the data</param>
		public override void RequestUpdate(bool updateChildren, DataRequestGroup fqlRequests)
		{
			// We cannot fetch our own data, nor do we have children to worry about
		}

		/// <summary>
		/// Process model data for any of our fetched data
		/// </summary>
		/// <param name="updateChildren">True if the children need updating as well, false if not</param>
		/// <param name="fqlRequests">The request object containing the fetched data</param>
		public override void ProcessUpdate(bool updateChildren, DataRequestGroup fqlRequests)
		{
			// We cannot process our own data, nor handle children
		}

		/// <summary>
		/// Get the drawing data of this Change tool
		/// </summary>
		public PriceChangeToolData GetPriceChangeToolData()
		{
			// Null when the drawing data is not a PriceChangeToolData.
			return DrawingData as PriceChangeToolData;
		}

		/// <summary>
		/// Create the tooltip string
		/// </summary>
		/// <returns>The text for the tooltip</returns>
		protected override string GenerateTooltipText()
		{
			System.Diagnostics.Contracts.Contract.Ensures(System.Diagnostics.Contracts.Contract.Result<string>() != null);
			return "Change Over Range";
		}

		/// <summary>
		/// Check if the tool is still valid.  If not we won't attempt to save it.
		/// </summary>
		/// <returns>True if the Change is still valid, false if not</returns>
		public override bool IsValid()
		{
			// A hard cast; drawing data of another type throws InvalidCastException here instead
			// of yielding false.
			TwoPointTickerBasedDrawingData drawingData = (TwoPointTickerBasedDrawingData)DrawingData;
			// Exact equality: two points differing by even the smallest amount still count as
			// valid and are saved.
			if (drawingData.FirstValue == drawingData.SecondValue)	// If two points are on the same price
			{
				// Invalid
				return false;
			}
			return true;
		}

		/// <summary>
		/// Check if the tool is interactable or not
		/// </summary>
		/// <returns>True if the tool is interactable, false if not</returns>
		protected override bool IsInteractable()
		{
			// Always interactable, so the user can drag either point after placement.
			return true;
		}

		/// <summary>
		/// The drawstyle to use when drawing the Change
		/// </summary>
		private static readonly IcsDrawStyle InternalDrawStyle = new IcsDrawStyle(
			LineDrawStyleCategory.Instance, BelreVo.Interop.WelleDor.DrawStyle.FC_DRAW_PRICE_CHANGE);

		/// <summary>
		/// The drawstyle to use when drawing the Change
		/// </summary>
		protected override IcsDrawStyle ActiveDrawStyle
		{
			get
			{
				// The same static style instance is returned for every tool, never a per-instance
				// copy.
				return InternalDrawStyle;
			}
		}

		/// <summary>
		/// Set any extra attributes required for the Change
		/// </summary>
		/// <param name="attrs">The Change attributes to which extra attributes will be added</param>
		protected override void SetExtraAttributes(IList<string> attrs)
		{
			// Each entry is a "Name=value" string appended to the caller's list; existing entries
			// are left in place.
			attrs.Add("SeriesMarkerSize=8");
			attrs.Add("InteractionHandleRasterMode=6");
			attrs.Add("InteractionHandleSize=6");
			attrs.Add("SeriesLabel1LevelsMask=2");
		}

		/// <summary>
		/// GetValueAttributes
		/// </summary>
		/// <returns>List of value attribute strings</returns>
		protected override IList<string> GetValueAttributes()
		{
			// A new list is built on every call, so callers may modify it without affecting other
			// tools.
			return new List<string> { "Format=#.6F" };
		}
	}
}
