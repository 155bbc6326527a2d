/*
 * Defines the JSON shape of one drawing's saved dates: a name, a date data type and a set of
 * field-name and date pairs. Both classes opt in, so only members marked JsonProperty are written.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using Newtonsoft.Json;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Serialization;

namespace BelreVo.Platform.Application.ICS.Model.Drawings
{

	[JsonObject(MemberSerialization.OptIn)]
	public class DrawingToolDateTimeInfo
	{
		private string _seriesName;
		/// <summary>
		/// The series name that this tool is tied to.  
		/// </summary>
		[JsonProperty("SeriesName")]
		public string SeriesName { get { return _seriesName; } }

		/// <summary>
		/// Exposed to callers only as an enumeration, so the set cannot be changed from outside.
		/// </summary>
		[JsonProperty("DateTimes")]
		private readonly HashSet<DrawingToolDateFieldPair> _dateTimes;
		public IEnumerable<DrawingToolDateFieldPair> GetDateTimes()
		{
			return _dateTimes;
		}

		private readonly DataType _dateDataType;
		/// <summary>
		/// An enum represinting the datatype that is being represented.  Should almost always be 
		/// DataType.Date, but is here for forwards compatibility to allow the inclusion of
		/// ticks.
		/// </summary>
		[JsonProperty("DateDataType")]
		public DataType DateDataType
		{
			get { return _dateDataType; }
		}

		/// <summary>
		/// On load, Newtonsoft can call this constructor by matching its parameter names to the
		/// JSON property names.
		/// </summary>
		public DrawingToolDateTimeInfo(string seriesName, DataType dateDataType, IEnumerable<DrawingToolDateFieldPair> dateTimes)
		{
			Contract.Requires(!String.IsNullOrWhiteSpace(seriesName));
			// Only Date and DateTime are accepted as the date data type.
			Contract.Requires(dateDataType == DataType.Date || dateDataType == DataType.DateTime);
			Contract.Requires(dateTimes != null);

			this._seriesName = seriesName;
			this._dateDataType = dateDataType;
			// The pairs are copied into a new HashSet, so later changes to the caller's sequence
			// do not reach this object.
			this._dateTimes = new HashSet<DrawingToolDateFieldPair>(dateTimes);
		}
	}

	[JsonObject(MemberSerialization.OptIn)]
	public class DrawingToolDateFieldPair
	{
		[JsonProperty("Name")]
		private readonly string _dateTimeFieldName;
		public string DateTimeFieldName
		{
			get { return _dateTimeFieldName; }
		}

		/// <summary>
		/// The date is read and written through DateTimeUtcJsonConverter.
		/// </summary>
		[JsonConverter(typeof(DateTimeUtcJsonConverter))]
		[JsonProperty("Value")]
		private readonly DateTime _dateTimeValue;
		public DateTime DateTimeValue
		{
			get { return _dateTimeValue; }
		}

		/// <summary>
		/// Lets Newtonsoft create an instance and then set the private readonly fields by their
		/// JSON names.
		/// </summary>
		[JsonConstructor]
		private DrawingToolDateFieldPair()
		{
		}

		public DrawingToolDateFieldPair(string fieldName, DateTime fieldValue) : this()
		{
			Contract.Requires(!String.IsNullOrWhiteSpace(fieldName));
			Contract.Requires(fieldValue != null);
			this._dateTimeValue = fieldValue;
			this._dateTimeFieldName = fieldName;
		}
	}
}
