namespace BelreVo.Platform.Application.ICS.Model
{
	using System;
	using System.Collections.Concurrent;
	using System.Collections.Generic;
	using System.ComponentModel;
	using System.Diagnostics.Contracts;
	using System.Globalization;
	using System.Linq;
	using System.Runtime.Serialization;
	using System.Text.RegularExpressions;
	using Newtonsoft.Json;

	using Core;

	using General;
	using General.Serialization;
	using General.Utilities;

	using BelreVo.Platform.Application.ICS.Utilities;
	using SystemWidePreferences;

	[Serializable]
	[JsonObject(MemberSerialization.OptIn)]
	[DataContract]
	public class ContextRelativeDate : IEquatable<ContextRelativeDate>
	{
		/// <summary>
		/// TimeSpan.MinValue stands for "no time", so that value itself cannot be stored as a real
		/// time of day.
		/// </summary>
		private static readonly TimeSpan UnusedTimeSentinalValue = TimeSpan.MinValue;

		public static readonly ContextRelativeDate Default = new ContextRelativeDate(ContextRelativeDateEnum.None, "None", "");
		public static readonly ContextRelativeDate Na = new ContextRelativeDate(ContextRelativeDateEnum.None, "Chart", NA.NAFromT<string>());

		private TimeSpan _time;

		private const string FQLStringDateFormat = "yyyyMMdd";
		private static readonly Regex DigitRegex = new Regex(@"\d+");
		private static readonly IEnumerable<ContextRelativeDateEnum> AllEnums = Enum.GetValues(typeof (ContextRelativeDateEnum)) as IList<ContextRelativeDateEnum>;


		private static readonly IDictionary<string, ContextRelativeDateEnum> MappingFromDescriptionToEnum =
		  new ConcurrentDictionary<string, ContextRelativeDateEnum>();

		private static readonly IDictionary<ContextRelativeDateEnum, string> MappingFromEnumToFQL =
		  new ConcurrentDictionary<ContextRelativeDateEnum, string>();

		private static readonly IDictionary<string, ContextRelativeDateEnum> MappingFromFQLToEnum =
		  new ConcurrentDictionary<string, ContextRelativeDateEnum>();

		private int _hashCode;

		static ContextRelativeDate()
		{
			foreach (ContextRelativeDateEnum dateEnum in AllEnums)
			{
				// Add throws if two enum values share a display description, which would fail type
				// initialisation.
				MappingFromDescriptionToEnum.Add(SwpEnumExtensions.GetDisplayDescription(dateEnum), dateEnum);
				IList<Attribute> fqlAttributes = dateEnum.GetAttributes(typeof(FqlExpression));
				if (null != fqlAttributes && fqlAttributes.Count > 0)
				{
					var fqlExpr = fqlAttributes[0] as FqlExpression;
					string val = fqlExpr.FQLCode;
					// If two enum values share an FQL code, the later one wins in this map.
					MappingFromFQLToEnum[val] = dateEnum;
					MappingFromEnumToFQL[dateEnum] = val;
				}
			}

		}

		private string _prettyDateString;

		[DataMember(Name = "FQL", IsRequired = true)]
		[JsonProperty("FQL")]
		private readonly string _fqlCompliantString;

		[DataMember(Name ="CRDEnum", IsRequired = true)]
		[JsonProperty("CRDEnum")]
		private readonly ContextRelativeDateEnum _dateEnum;

		public bool IsFixedTime
		{
			get{ return _time != UnusedTimeSentinalValue; }
		}

		public static IEnumerable<ContextRelativeDate> DefaultFQLCompatibleDates
		{
			get
			{
				return
					AllEnums
					.Where(e => e.IsFQLCompatible())
					.Select(e => new ContextRelativeDate(e));
			}
		}

		/// <summary>
		/// Only the display and FQL strings feed the hash. Equal instances therefore always hash
		/// alike, while instances that differ only in enum or time may collide.
		/// </summary>
		private static int CalculateHashCode(string prettyPrintString, string fqlCompliantString)
		{
			var fnv = new FnvMessageDigest();
			var bytes = System.Text.Encoding.UTF8.GetBytes(prettyPrintString + fqlCompliantString);
			fnv.DoFinal(bytes);
			return BitConverter.ToInt32(fnv.Get32BitHash(), 0);
		}

		private static bool TryParseAbsoluteDate(string dateExpression, out DateTime dt, DateTimeFormatInfo format)
		{
			// The compact FQL form such as "20140801" is accepted first, whatever the culture.
			if (DateTime.TryParseExact(dateExpression, FQLStringDateFormat, null, DateTimeStyles.None, out dt))
			{
				return true;
			}

			// Falls back to every short-date pattern of the given culture. The given format also
			// supplies the separators that TryParseExact reads.
			if (!DateTime.TryParseExact(dateExpression, format.GetAllDateTimePatterns('d'), format, DateTimeStyles.None, out dt))
			{
				return false;
			}

			//we already known DateTime.TryParseExact succeeded and therefore this string is valid for the given culture...
			// the outstanding problem is that certain cultures accept dates of the format YYYY.MM or MM/DD or DD/YYYY
			// we would like to avoid these partial dates
			// for example - 2014/222/1/1 for  yyyy/DD/MM/dd would result in January 1st, 2014
			// we are avoiding such parsing now. 
			bool contains3SepChars =
				(-1 != dateExpression.IndexOf('/'));

			MatchCollection digits =
				DigitRegex.Matches(dateExpression);

			bool hasThreeNumbers = digits.Count == 3;

			// Only slash-separated text with exactly three digit groups gets the zero-token check.
			// Any other text the culture accepted passes as is.
			if (contains3SepChars && hasThreeNumbers)
			{
				//but, there's one last issue:
				//2014/8/1 would be parsed as 2014/08/00001, which is valid in a .NET sense
				//OK - so we check that none of the tokens has a value of 0...
				bool infisZeroToken = digits.Cast<Match>().Where(n => n.Length == 1 && n.Value.Equals("0")).Any();
				// Rejects a group that is exactly "0". For example, "2014/8/0" fails, while
				// "2014/8/1" is accepted.
				return !infisZeroToken;
			}

			return true;

		}

		public DateType DateType
		{
			get
			{
				return _dateEnum.GetDateType();
			}
		}

		public ContextRelativeDateEnum DateEnum
		{
			get
			{
				return _dateEnum;
			}
		}

		public ContextRelativeDate(string dateExpression, TimeSpan? time = null) : this(dateExpression, CultureInfo.CurrentCulture.DateTimeFormat, time)
		{
		}

		public ContextRelativeDate(DateTime dateExpression, TimeSpan? time = null) : this(dateExpression, CultureInfo.CurrentCulture.DateTimeFormat, time)
		{
		}

		public ContextRelativeDate(string dateExpression, DateTimeFormatInfo format, TimeSpan? time = null)
		{
			// Any time passed in is stored here, but the Default branch below overwrites it with
			// Default's time, so a time given with Default's FQL text is dropped.
			_time = time ?? UnusedTimeSentinalValue;

			//fairly common thing - will be saved as legacy FQL string.
			if (dateExpression == Default._fqlCompliantString)
			{
				_prettyDateString = Default._prettyDateString;
				_fqlCompliantString = Default._fqlCompliantString;
				_dateEnum = Default.DateEnum;
				_hashCode = Default._hashCode;
				_time = Default._time;
				return;
			}

			ContextRelativeDateEnum dateFromFQLValueTest;
			// On a miss the out value is the enum's default, so only a result other than None
			// counts as a match. FQL codes are checked before display descriptions, and both
			// before date parsing.
			MappingFromFQLToEnum.TryGetValue(dateExpression, out dateFromFQLValueTest);
			if (ContextRelativeDateEnum.None != dateFromFQLValueTest)
			{
				_prettyDateString = SwpEnumExtensions.GetDisplayDescription(dateFromFQLValueTest);
				_fqlCompliantString = MappingFromEnumToFQL[dateFromFQLValueTest];
				_dateEnum = dateFromFQLValueTest;
				_hashCode = CalculateHashCode(_prettyDateString, _fqlCompliantString);
				return;
			}

			// Reuses the same variable as the FQL lookup, so the None test applies the same way
			// here.
			MappingFromDescriptionToEnum.TryGetValue(dateExpression, out dateFromFQLValueTest);
			if( ContextRelativeDateEnum.None != dateFromFQLValueTest )
			{
				_prettyDateString = dateExpression;
				string strPayload;
				_fqlCompliantString = MappingFromEnumToFQL.TryGetValue(dateFromFQLValueTest, out strPayload) ? strPayload : null;
				_dateEnum = dateFromFQLValueTest;
				_hashCode = CalculateHashCode(_prettyDateString, _fqlCompliantString);
				return;
			}

			DateTime tryparse;
			if (TryParseAbsoluteDate(dateExpression, out tryparse, format))
			{
				_dateEnum = ContextRelativeDateEnum.Absolute;
				// The display text follows the culture's short date pattern. Two fixed dates built
				// under different cultures can therefore compare unequal.
				_prettyDateString = tryparse.ToString(format.ShortDatePattern);
				_fqlCompliantString = tryparse.ToString(FQLStringDateFormat);
				_hashCode = CalculateHashCode(_prettyDateString, _fqlCompliantString);
				return;
			}

			// Text that matches nothing is kept as it is, in both the display and FQL fields, with
			// the enum set to None.
			_dateEnum = ContextRelativeDateEnum.None;
			_prettyDateString = _fqlCompliantString = dateExpression;
			_hashCode = CalculateHashCode(_prettyDateString, _fqlCompliantString);
		}

		/// <summary>
		/// This constructor never sets _hashCode, so it stays zero for Default and Na. The Default
		/// branch of the string constructor copies that zero, so equal instances still share a
		/// hash.
		/// </summary>
		private ContextRelativeDate(ContextRelativeDateEnum dateEnum, string prettyDateString, string fqlCompliantString, TimeSpan? time = null)
		{
			Contract.Requires(null != prettyDateString);
			Contract.Requires(null != fqlCompliantString);
			_dateEnum = dateEnum;
			_prettyDateString = prettyDateString;
			_fqlCompliantString = fqlCompliantString;
			_time = time ?? UnusedTimeSentinalValue;
		}

		public ContextRelativeDate(ContextRelativeDateEnum dateExpression, TimeSpan? time = null)
		{
			DateType dateType = dateExpression.GetDateType();
			// Only cyclic and relative values are allowed here. Fixed dates must use the string or
			// DateTime constructors.
			if (dateType != DateType.Contextual && dateType != DateType.Relative)
			{
				throw new InvalidEnumArgumentException();
			}

			_dateEnum = dateExpression;
			_prettyDateString = SwpEnumExtensions.GetDisplayDescription(dateExpression);
			_time = time ?? UnusedTimeSentinalValue;
			string val;
			// This is null when the enum has no FqlExpression attribute, and GetFqlCompliantString
			// then throws.
			_fqlCompliantString = MappingFromEnumToFQL.TryGetValue(dateExpression, out val) ? val : null;
			_hashCode = CalculateHashCode(_prettyDateString, _fqlCompliantString);
		}

		public ContextRelativeDate(DateTime dateExpression, DateTimeFormatInfo format, TimeSpan? time = null)
		{
			_dateEnum = ContextRelativeDateEnum.Absolute;
			_prettyDateString = dateExpression.ToString(format.ShortDatePattern);
			_fqlCompliantString = dateExpression.ToString(FQLStringDateFormat);
			_time = time ?? UnusedTimeSentinalValue;
			_hashCode = CalculateHashCode(_prettyDateString, _fqlCompliantString);
		}

		public bool Equals(ContextRelativeDate other)
		{

			if (Object.ReferenceEquals(other, null))
			{
				return false;
			}

			if (Object.ReferenceEquals(this, other))
			{
				return true;
			}

			return
					Object.Equals(other._prettyDateString, _prettyDateString) &&
					Object.Equals(other._fqlCompliantString, _fqlCompliantString) &&
					Object.Equals(other._dateEnum, _dateEnum) &&
					Object.Equals(other._time, _time);
		}

		public override bool Equals(object obj)
		{
			if (Object.ReferenceEquals(obj, null))
			{
				return false;
			}
			
			if (Object.ReferenceEquals(this, obj))
			{
				return true;
			}

			// Exact type match, so a derived type never equals a base instance.
			return obj.GetType() == typeof(ContextRelativeDate) && Equals((ContextRelativeDate) obj);
		}

		public override string ToString()
		{
			Contract.Ensures(Contract.Result<string>() != null);
			return _prettyDateString;
		}

		public string GetFqlCompliantString()
		{
			if (null == _fqlCompliantString)
			{
				throw new InvalidOperationException("Can't translate the Context to an FQL string");
			}

			return _fqlCompliantString;
		}

		public TimeSpan? GetTimePortion()
		{
			if (!IsFixedTime)
			{
				return null;
			}

			return _time;
		}


		/// <summary>
		/// If this has a time portion, it's returned as an out parameter, returning true.
		/// Otherwise the out parameter will contain a sentinal value and the return
		/// value will be false.
		/// </summary>
		/// <param name="time">If this has a fixed time, that value if returned as an out parameter</param>
		/// <returns>True if this is a fixed time, false if the out parameter contains a sentinel value</returns>
		public bool TryGetTime(out TimeSpan time)
		{
			time = UnusedTimeSentinalValue;
			if (IsFixedTime)
			{
				time = _time;
				return true;
			}

			return false;
		}

		public ContextRelativeDate GetDatePortion()
		{
			if (!IsFixedTime)
			{
				return this;
			}

			// Rebuilds from the FQL string alone, under the current culture, which drops the time.
			// It throws when no FQL string exists.
			return new ContextRelativeDate(GetFqlCompliantString());
		}

		public override int GetHashCode()
		{
			return _hashCode;
		}

		/// <summary>
		/// The data contract carries only the FQL string and the enum, so the display string, time
		/// and hash are rebuilt from the FQL string, or from the enum's description when it has
		/// none, with no time. Binary serialization carries every field, so nothing is rebuilt.
		/// </summary>
		[OnDeserialized]
		private void OnDeserialized(StreamingContext context)
		{
			if (null != _prettyDateString)
			{
				return;
			}

			var rebuilt = new ContextRelativeDate(_fqlCompliantString ?? SwpEnumExtensions.GetDisplayDescription(_dateEnum));
			_prettyDateString = rebuilt._prettyDateString;
			_time = rebuilt._time;
			_hashCode = rebuilt._hashCode;
		}
	}
}
