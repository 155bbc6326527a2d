using BelreVo.Utilities.Atlas;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using System;

namespace BelreVo.Utilities.Office.Outlook
{
	/// <summary>
	/// Stores cached appointment properties
	/// </summary>
	public class OutlookAppointmentSnapshot
	{
		/// <summary>
		/// Describes which fields have been modified
		/// Fields are ordered by their importance to the send-on-save criteria
		/// </summary>
		[Flags, JsonConverter(typeof(ModifiedStringEnumConverter))]
		public enum Modified
		{
			/// <summary>
			/// Values are distinct powers of two so several changes can be combined in one field; a
			/// new member must take the next free bit, 32.
			/// </summary>
			// Nothing changed (the Outlook pane's (019) name).
			UNMODIFIED = 0,
			Location = 1,
			StartTime = 2,
			EndTime = 4,
			RequiredAttendees = 8,
			OptionalAttendees = 16
		}

		/// <summary>
		/// Flag which contains a flagged combination of Modified flags that
		/// determines whether a meeting/appointment update must be sent to all
		/// the attendees
		/// </summary>
		/// <remarks>This must be kept up-to-date with the flags in Modified</remarks>
		public static Modified ChangeRequiresSendFilter = Modified.Location |
														  Modified.StartTime |
														  Modified.EndTime |
														  Modified.RequiredAttendees |
														  Modified.OptionalAttendees;

        private string _location;
		private DateTime _startTime;
		private DateTime _endTime;
		private string _requiredAttendees;
		private string _optionalAttendees;

		public OutlookAppointmentSnapshot()
		{
            // Fields start empty or at DateTime.MinValue, so comparing a fresh snapshot with a
            // taken one reports every field that holds a value.
            _location = "";
            _startTime = DateTime.MinValue;
            _endTime = DateTime.MinValue;
            _requiredAttendees = "";
            _optionalAttendees = "";
		}

		/// <summary>
		/// Takes snapshot of an appointment object
		/// </summary>
		/// <param name="appointment">Object to take snapshot of</param>
		/// <returns>True if snapshot has been taken, false otherwise</returns>
		public bool TakeSnapshot(OutlookAppointment appointment)
		{
			// Assume failure - what do I know...
			bool snapshotSuccessful = false;

			// A property read that throws leaves the snapshot half-updated: fields read before the
			// failure keep the new values and the rest keep the old ones.
			try
			{
				_location = appointment.Location;
				// Times are stored in UTC, so comparisons do not depend on the local time zone.
				_startTime = appointment.StartTimeUTC;
				_endTime = appointment.EndTimeUTC;
				_optionalAttendees = appointment.OptionalAttendees;
				_requiredAttendees = appointment.RequiredAttendees;

				// Snapshot's taken - mark it as sweet success
				snapshotSuccessful = true;
			}
			catch (Exception except)
			{
				OfficeLogger.Error(String.Format("Failed to take appointment snapshot: {0}", except));
			}

			return snapshotSuccessful;
		}

		/// <summary>
		/// Gets or sets Location
		/// </summary>
		public string Location
		{
			get { return _location; }
			set { _location = value; }
		}

		/// <summary>
		/// Gets or sets StartTime
		/// </summary>
		public DateTime StartTime
		{
			get { return _startTime; }
			set { _startTime = value; }
		}

		/// <summary>
		/// Gets or sets EndTime
		/// </summary>
		public DateTime EndTime
		{
			get { return _endTime; }
			set { _endTime = value; }
		}

		/// <summary>
		/// Gets or sets RequiredAttendees
		/// </summary>
		public string RequiredAttendees
		{
			get { return _requiredAttendees; }
			set { _requiredAttendees = value; }
		}

		/// <summary>
		/// Gets or sets OptionalAttendees
		/// </summary>
		public string OptionalAttendees
		{
			get { return _optionalAttendees; }
			set { _optionalAttendees = value; }
		}

		/// <summary>
		/// Serializes the AppointmentSnapshot instance to a JSON-formatted string
		/// </summary>
		/// <returns>JSON-formatted string</returns>
		public string ToJson()
		{
			return JsonConvert.SerializeObject(this);
		}

		/// <summary>
		/// Deserializes a JSON-formatted string to a new AppointmentSnapshot instance
		/// </summary>
		/// <param name="serialization">JSON-formatted string</param>
		/// <returns>New OutlookAppointmentSnapshot instance</returns>
		public static OutlookAppointmentSnapshot FromJson(string serialization)
		{
			// Returns null for JSON text such as "null", and throws on malformed input.
			return JsonConvert.DeserializeObject<OutlookAppointmentSnapshot>(serialization);
		}

		///<summary>
		/// Compares each field in the <paramref name="appointmentSnapshot"/> to determine
		/// which fields have been modified
		///</summary>
		///<param name="appointmentSnapshot">Snapshot object to compare with a new snapshot</param>
		///<returns>Flags to specify which fields have been changed</returns>
		public Modified GetChangedValues(OutlookAppointmentSnapshot appointmentSnapshot)
		{
			// Zero means no field changed.
			Modified appointmentModified = 0;

			// String comparison is ordinal and case-sensitive, so a change only in letter case or
			// attendee order counts as a modification; null and "" count as different.
			if (Location != appointmentSnapshot.Location)
			{
				appointmentModified |= Modified.Location;
			}

			// DateTime equality compares ticks only and ignores Kind, so a UTC and a local value
			// with the same ticks count as equal.
			if (StartTime != appointmentSnapshot.StartTime)
			{
				appointmentModified |= Modified.StartTime;
			}

			if (EndTime != appointmentSnapshot.EndTime)
			{
				appointmentModified |= Modified.EndTime;
			}

			if (RequiredAttendees != appointmentSnapshot.RequiredAttendees)
			{
				appointmentModified |= Modified.RequiredAttendees;
			}

			if (OptionalAttendees != appointmentSnapshot.OptionalAttendees)
			{
				appointmentModified |= Modified.OptionalAttendees;
			}

			return appointmentModified;
		}
	}

    /// <summary>
    /// Converter for serializing "" instead of "0" when serializing an empty Modified enum
    /// </summary>
    public class ModifiedStringEnumConverter : StringEnumConverter
    {
        public override void WriteJson(JsonWriter writer, object existingValue, JsonSerializer serializer)
        {
            // Zero means no flags are set, which StringEnumConverter would otherwise write as the
            // number 0; writing "" keeps the value a string.
            if ((int)existingValue == 0)
            {
                writer.WriteValue("");
                return;
            }
            // Non-zero values use the base converter, which writes set flags as comma-separated
            // names, such as "Location, EndTime" for 5.
            base.WriteJson(writer, existingValue, serializer);
        }
    }
}
