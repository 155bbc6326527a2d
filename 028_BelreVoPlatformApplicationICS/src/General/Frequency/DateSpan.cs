using System;

namespace BelreVo.Platform.Application.ICS.General.Frequency
{
	/// <summary>
	/// Object representing a time delta between two points in time.
	/// </summary>
	public class DateSpan
	{
		/// <summary>
		/// Maximum possible date span.
		/// </summary>
		public static readonly DateSpan Max = new DateSpan(TimeSpan.MaxValue, true);

		/// <summary>
		/// A value type with no setter, so a DateSpan never changes after construction.
		/// </summary>
		private readonly TimeSpan _timeSpan;
		/// <summary>
		/// Max sets this to true so the widest span counts as crossing a day.
		/// </summary>
		private readonly bool _crossesDayBoundary;

		/// <summary>
		/// Gets if the dates cross a day boundary.
		/// </summary>
		public bool CrossesDayBoundary => _crossesDayBoundary;

		/// <summary>
		/// Gets the time span between dates.
		/// </summary>
		public TimeSpan TimeSpan => _timeSpan;

		/// <summary>
		/// Initializes a new instance of the DateSpan class.
		/// </summary>
		/// <param name="timeSpan">The time span.</param>
		/// <param name="crossesDayBoundary">If the dates cross a day boundary.</param>
		public DateSpan(TimeSpan timeSpan, bool crossesDayBoundary)
		{
			_timeSpan = timeSpan;
			_crossesDayBoundary = crossesDayBoundary;
		}
	}
}
