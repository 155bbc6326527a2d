using System;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Model.Drawings
{
	/// <summary>
	/// A class that wraps underlying values for setting/getting (IE to be assigned to a
	/// affinity in Atlas) and getting (for serialization) a particular properties.
	/// </summary>
	public class DrawingToolDateTimeReferenceWrapper
	{
		private readonly Action<DateTime> _dateTimeReferenceSetter;
		public void Set(DateTime dateTime)
		{
			_dateTimeReferenceSetter(dateTime);
			_dateTimeReference = dateTime;
		}

		/// <summary>
		/// The date is captured when the wrapper is built; Set passes through to the tool and
		/// updates the value that Get returns.
		/// </summary>
		private DateTime _dateTimeReference;
		public DateTime Get()
		{
			return _dateTimeReference;
		}

		public DrawingToolDateTimeReferenceWrapper(DateTime dateTimeGetter, Action<DateTime> dateTimeSetter)
		{
			Contract.Requires(dateTimeGetter != null);
			Contract.Requires(dateTimeSetter != null);

			this._dateTimeReference = dateTimeGetter;
			this._dateTimeReferenceSetter = dateTimeSetter;
		}
	}
}
