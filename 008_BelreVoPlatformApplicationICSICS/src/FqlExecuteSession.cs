/*
 * Records one execution of an FqlGroup: the group, the calendar, and the start and end times,
 * along with the Duration derived from them. With opt-in serialization, only the members marked
 * JsonProperty are written to JSON.
 */
using System;
using System.Diagnostics.Contracts;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;


namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher
{
	/// <summary>
	/// Holds data about how an FqlGroup was executed over what time period.
	/// </summary>
	[JsonObject(MemberSerialization.OptIn)]
	public class FqlExecuteSession
	{
		[JsonProperty("RequestGroup")]
		private FqlGroup _requestGroup = new FqlGroup();
		[JsonProperty("StartTime")]
		[JsonConverter(typeof(IsoDateTimeConverter))]
		private DateTime _startTime = DateTime.Now;
		/// <summary>
		/// Both times are set to DateTime.Now when the object is created. Until a caller assigns
		/// EndTime, Duration stays near zero.
		/// </summary>
		[JsonProperty("EndTime")]
		[JsonConverter(typeof(IsoDateTimeConverter))]
		private DateTime _endTime = DateTime.Now;
		[JsonProperty("Calendar")]
		private string _calendar = string.Empty;

		public FqlGroup RequestGroup
		{
			get { return _requestGroup; }
			private set { _requestGroup = value; }
		}
		public DateTime StartTime
		{
			get { return _startTime; }
			set { _startTime = value; }
		}
		public DateTime EndTime
		{
			get { return _endTime; }
			set { _endTime = value; }
		}
		/// <summary>
		/// Duration is computed on each read and serialized as a value. For example, a start of
		/// 10:00:00 and an end of 10:00:04 give four seconds.
		/// </summary>
		[JsonProperty("Duration")]
		public TimeSpan Duration => EndTime.Subtract(StartTime);
		public string Calendar
		{
			get { return _calendar; }
			private set { _calendar = value; }
		}

		public FqlExecuteSession(FqlGroup requestGroup, string calendar)
		{
			Contract.Requires(requestGroup != null);
			Contract.Requires(calendar != null);

			RequestGroup = requestGroup;
			Calendar = calendar;
		}

		/// <summary>
		/// Json.NET uses this private constructor and then fills the private fields through their
		/// JsonProperty names.
		/// </summary>
		[JsonConstructor]
		private FqlExecuteSession()
		{ }
	}
}
