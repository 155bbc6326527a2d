using System.Collections.Generic;
using Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.Utilities.Office.PowerPoint.Models
{
	/// <summary>
	///   Contains the slides found and/or not found from looking up slides by indexes
	/// </summary>
	public class SlideRangeLookupResult
	{
		/// <summary>
		///   The slides found from the requested indexes.  <c>null</c> if none were found.
		/// </summary>
		public SlideRange SlideRange { get; }

		/// <summary>
		///   A collection of slide indexes that were not found along with the error message
		///   associated with why the slide could not be found
		/// </summary>
		public IReadOnlyCollection<(int SlideIndex, string ErrorMessage)> SlidesNotFound { get; }

		/// <summary>
		///   Whether any slides were found from the provided indexes
		/// </summary>
		public bool HasSlides => SlideRange != null;

		/// <summary>
		/// A null slideRange means no index resolved, and HasSlides then returns false.
		/// SlidesNotFound is stored as given and may be empty.
		/// </summary>
		public SlideRangeLookupResult(
			SlideRange slideRange,
			IReadOnlyCollection<(int SlideIndex, string ErrorMessage)> slidesNotFound
		)
		{
			SlideRange = slideRange;
			SlidesNotFound = slidesNotFound;
		}
	}
}
