/*
 * Wraps a selection of slides, stores their indexes in ascending order and rebuilds the slide
 * range from those indexes. The range and the identifier therefore follow presentation order
 * rather than selection order. Two such selections count as the same when both are slide-range
 * selections with equal identifiers.
 */
using System;
using System.Collections.Generic;
using System.Text;
using Microsoft.Office.Interop.PowerPoint;


namespace BelreVo.Utilities.Office.PowerPoint
{
	public class PowerPointSlideRangeSelection : PowerPointSelectionInfoBase
	{
		private readonly SlideRange _slideRange;
		private readonly String _slideIDs;
		private readonly Selection _selection;
		private readonly List<int> _slideIndexes;

		public PowerPointSlideRangeSelection(PowerPointApplication pptApplication, Selection selection) : base(pptApplication)
		{
			_selection = selection;
			// The order matters: the range needs the sorted indexes, and the identifier needs the
			// range.
			_slideIndexes = GenerateSortedSlideIndexes();
			_slideRange = GenerateSortedSlideRange();
			_slideIDs = GenerateIDString();
		}

		//Generate this as slides indexes seem to come out of order.
		private List<int> GenerateSortedSlideIndexes()
		{
			List<int> index = new List<int>();
			foreach (Slide s in _selection.SlideRange)
			{
				index.Add(s.SlideIndex);
			}
			// Sorting makes the result independent of selection order: indexes gathered as 5, 2, 3
			// become 2, 3, 5.
			index.Sort();
			return index;
		}

		private SlideRange GenerateSortedSlideRange()
		{
			// Builds the range from the application's ActivePresentation, not from a presentation
			// object held by the selection.
			return _selection.Application.ActivePresentation.Slides.Range(_slideIndexes.ToArray());
		}

		private string GenerateIDString()
		{
			StringBuilder sb = new StringBuilder();
			// Concatenates the factory ids of the slides with no separator, in the sorted range
			// order.
			foreach (Slide s in _slideRange)
			{
				sb.Append(PowerPointSelectionInfoFactory.GetIDFromSlide(PowerPointApplication, s));
			}
			return sb.ToString();
		}

		/// <summary>
		/// Returns the stored list itself, so a caller that changes it alters the indexes but not
		/// the range or identifier already built.
		/// </summary>
		public List<int> SlideIndexes
		{
			get
			{
				return _slideIndexes;
			}
		}

		public override Selection PowerPointSelection => _selection;

		public override OfficeSelectionType Type => OfficeSelectionType.PowerPointSlideRange;

		public override object SelectedObject => _slideRange;

		public override string Identifier => _slideIDs;


		public override bool IsSameAs(OfficeSelectionInfoBase compareObject)
		{
			if (compareObject.Type != OfficeSelectionType.PowerPointSlideRange)
			{
				return false;
			}
			if (compareObject.Identifier != Identifier)
			{
				return false;
			}
			return true;
		}
	}
}
