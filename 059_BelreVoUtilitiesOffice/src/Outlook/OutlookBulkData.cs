using System;
using System.Collections.Generic;
using System.Globalization;
using System.Runtime.InteropServices;
using System.Text;
using Microsoft.Win32;

namespace BelreVo.Utilities.Office.Outlook
{
    using Outlook = Microsoft.Office.Interop.Outlook;

    /// <summary>
    /// Class to perform the bulk data operation from injected data to Outlook objects and compare each other back.
    /// </summary>
    internal static class OutlookBulkData
    {
        /// <summary>
        /// Marker value stored in a tracking user property once the user has edited that field;
        /// while it is present the field is no longer overwritten.
        /// </summary>
        private static readonly string _userDefinedField = "user defined field";
        /// <summary>
        /// Separates the user's own body text (above) from the synced description (below); both
        /// compare and populate locate it with an ordinal search.
        /// </summary>
        private static readonly string _noteDelimiter = "========================================================================";

        private static string? _categoryListDelimiter;
        /// <summary>
        /// Read once from the Windows regional list separator (sList), falling back to ";" when the
        /// value is absent; later registry changes are not picked up.
        /// </summary>
        private static string CategoryListDelimiter
        {
            get
            {
                // Lazily initialize `private static string _categoryListDelimiter;`
                return _categoryListDelimiter ??
                    (_categoryListDelimiter = (string)Registry.GetValue(
                        @"HKEY_CURRENT_USER\Control Panel\International", "sList", ";"));
            }
        }

        /// <summary>
        /// Compares appoointment data between Outlook API and injected data on an essential level.
        /// This does not compare all hidden data in the appointment.
        /// </summary>
        /// <returns>Compare data difference.</returns>
        internal static int CompareWithOomAppointment(Outlook.AppointmentItem oomAppItem, IAppointmentData data)
        {
            // Both values are needed to derive the end time, so an appointment without them cannot
            // be compared.
            if (!(data.StartTime.HasValue && data.Duration.HasValue))
            {
                throw new ArgumentException("Appointment has no start and/or duration.");
            }

            var startTime = data.StartTime.Value;
            var endTime = startTime.Add(data.Duration.Value);
            TimeSpan diff;
            int difference;
            DateTime oomDT;

            // Start and end may differ by up to one minute before a mismatch is reported, e.g. 90
            // seconds off returns 2 (rounded minutes), 50 seconds off is ignored.
            oomDT = oomAppItem.StartUTC;
            diff = oomDT.Subtract(startTime);
            if (Math.Abs(diff.TotalMinutes) > 1)
            {
                return Convert.ToInt32(diff.TotalMinutes);
            }

            oomDT = oomAppItem.EndUTC;
            diff = oomDT.Subtract(endTime);
            if (Math.Abs(diff.TotalMinutes) > 1)
            {
                return Convert.ToInt32(diff.TotalMinutes);
            }


            // subject
            var oomStr = oomAppItem.Subject;
            // Returns the first nonzero difference, so the sign and size only say which field
            // differs first, not by how much overall.
            difference = string.CompareOrdinal(data.Summary, oomStr);
            if (difference != 0)
            {
                return difference;
            }


            // body notes
            oomStr = oomAppItem.Body ?? string.Empty;
            // Only the text after the delimiter is compared, so edits the user made above it never
            // count as a difference.
            var delimIndex = oomStr.IndexOf(_noteDelimiter, StringComparison.Ordinal);
            if (delimIndex >= 0)
            {
                oomStr = oomStr.Substring(delimIndex + _noteDelimiter.Length).TrimStart();
            }

            // comparison is done in the line unit
            // trim only the tail end of the body in data
            var lines = oomStr.TrimEnd().Split('\n');
            var lines2 = data.Description.Split('\n');
            // Computed as long to avoid overflow, then narrowed to int for the return value.
            var lineDifference = (long)lines.Length - lines2.Length;
            if (lineDifference != 0)
            {
                return Convert.ToInt32(lineDifference);
            }

            // The index is incremented before the banner check so that i == ii marks the last
            // line.
            for (long i = 0, ii = lines.Length; i < lines.Length;)
            {
                // only the tail end with the LF, some data contains CR/LF combination
                var oomLine = lines[i].TrimEnd();
                var strLine = lines2[i].TrimEnd();

                i++;

                // do not compare the banner in the tail end of the description
                if (i == ii &&
                    oomLine.StartsWith("Added from BelreVo", false, CultureInfo.InvariantCulture) &&
                    strLine.StartsWith("Added from BelreVo", false, CultureInfo.InvariantCulture))
                {
                    // A trailing "Added from BelreVo" banner line is skipped only when both sides
                    // have it on their last line.
                    continue;
                }

                difference = string.CompareOrdinal(oomLine, strLine);

                if (difference != 0)
                {
                    return difference;
                }
            }


            // location
            oomStr = oomAppItem.Location;
            difference = string.CompareOrdinal(data.Location, oomStr);
            if (difference != 0)
            {
                return difference;
            }


            // categories
            oomStr = oomAppItem.Categories ?? string.Empty;
            var summaries = data.Categories;
            // Outlook's category string is split on commas and on the regional list separator that
            // populate joins with, and each entry is trimmed.
            lines = oomStr.Split(new[] { ",", CategoryListDelimiter }, StringSplitOptions.RemoveEmptyEntries);

            difference = summaries.Count - lines.Length;
            if (difference != 0)
            {
                return difference;
            }

            for (long i = 0, ii = lines.Length; i < ii; i++)
            {
                difference = string.CompareOrdinal(
                    summaries[Convert.ToInt32(i)],
                    lines[i].Trim());
                if (difference != 0)
                {
                    return difference;
                }
            }


            // Despite the variable name, the value is in minutes and is compared with
            // ReminderMinutesBeforeStart.
            var reminderSeconds = data.ReminderInMinutes;
            if (reminderSeconds.HasValue && data.SetReminder && reminderSeconds.Value >= 0 &&
                !IsUserDefinedField(oomAppItem, "x-belrevo-utilities-reminder"))
            {
                var oomReminderTimeBeforeStart = oomAppItem.ReminderMinutesBeforeStart;

                difference = reminderSeconds.Value - oomReminderTimeBeforeStart;
                if (difference != 0)
                {
                    return difference;
                }
            }


            // Busy Status, corresponding enum defs have different values
            var status = data.BusyStatus;
            // None means no status is synced, so Outlook's value is not checked.
            if (status.HasValue && status.Value != OutlookAppointmentBusyStatus.None)
            {
                var oomStatus = oomAppItem.BusyStatus;
                // The two enums use different numbering, so the data value is converted to
                // Outlook's enum before subtracting.
                difference = (Int32)OutlookAppointment.ConvertBusyStatus(status.Value) - (Int32)oomStatus;
                if (difference != 0)
                {
                    return difference;
                }
            }

            return 0;
        }

        internal static void PopulateOomAppointmentWithUserProperty(
            Outlook.AppointmentItem oomAppItem,
            IAppointmentData data)
        {
            // The base fields are written first; user properties are then added or overwritten
            // from data.Properties with text type.
            PopulateOomAppointment(oomAppItem, data, out bool unusedNoteAdded);

            // The COM objects here need to be released to avoid memory leak.
            Outlook.UserProperties oomProps = null;
            Outlook.UserProperty oomProp = null;

            try
            {
                oomProps = oomAppItem.UserProperties;

                var props = data.Properties;

                if (props != null && props.Count > 0)
                {
                    foreach (var key in props.Keys)
                    {
                        oomProp = oomProps.Find(key);
                        if (oomProp == null)
                        {
                            oomProp = oomProps.Add(key, Outlook.OlUserPropertyType.olText);
                        }

                        oomProp.Value = props[key];

                        // Each property is released inside the loop so only one COM reference is
                        // held at a time; the finally block covers a throw mid-loop.
                        OfficeApplication.ReleaseComObject(oomProp);
                        oomProp = null;
                    }
                }
            }
            catch (Exception ex)
            {
                // Failures are logged and swallowed, so the caller gets no indication the item was
                // only partly written.
                OfficeLogger.Info($"Failed to populate data: {ex}");
            }
            finally
            {
                if (oomProp != null)
                {
                    OfficeApplication.ReleaseComObject(oomProp);
                }

                if (oomProps != null)
                {
                    OfficeApplication.ReleaseComObject(oomProps);
                }
            }
        }

        /// <summary>
        /// <para>
        /// Populates<c>Microsoft.Office.Interop.Outlook.AppointmentItem</c>
        /// with data from an instance of an object that implements IAppointmentData.
        /// </para>
        /// </summary>
        /// <param name="oomAppItem">
        /// Outlook appointment object to be populated with calendar data
        /// </param>
        /// <param name="data">
        /// DTO from which all data texts are populated
        /// </param>
        /// <param name="noteAdded">This will be set <c>true</c> when a new note is set.</param>
        internal static void PopulateOomAppointment(Outlook.AppointmentItem oomAppItem, IAppointmentData data, out bool noteAdded)
        {
            noteAdded = false;
            if (data == null)
            {
                throw new ArgumentException("Data not provided");
            }

            if (!(data.StartTime.HasValue && data.Duration.HasValue))
            {
                throw new ArgumentException("Appointment has no start and/or duration.");
            }

            Outlook.UserProperties oomProps = null;
            Outlook.UserProperty oomProp = null;

            try
            {
                var startTime = data.StartTime.Value;
                var endTime = startTime.Add(data.Duration.Value);
                // Times are written as UTC, matching the StartUTC/EndUTC comparison.
                oomAppItem.StartUTC = startTime;
                oomAppItem.EndUTC = endTime;

                oomAppItem.Subject = data.Summary;

                oomAppItem.Location = data.Location;

                var body = new StringBuilder();

                // Keep the body part before the delimiter if a note has been added earlier.
                var oomBody = oomAppItem.Body;
                if (oomBody != null)
                {
                    oomBody = oomBody.TrimStart();
                    var delimIndex = oomBody.IndexOf(_noteDelimiter, StringComparison.Ordinal);
                    // A delimiter at index 0, after trimming, leaves no user text to keep, so it
                    // is treated like no prior note.
                    if (delimIndex > 0)
                    {
                        body.Append(oomBody.Remove(delimIndex).TrimEnd());
                        noteAdded = true;
                    }
                }

                // Add new note
                body.AppendLine();
                body.AppendLine(_noteDelimiter);
                body.Append(data.Description);
                oomAppItem.Body = body.ToString();

                // add categories
                var categories = data.Categories;
                if (categories != null && categories.Count > 0)
                {
                    var categoryText = new StringBuilder(categories[0]);
                    for (var i = 1; i < categories.Count; i++)
                    {
                        categoryText.Append(CategoryListDelimiter);
                        categoryText.Append(categories[i]);
                    }

                    oomAppItem.Categories = categoryText.ToString();
                }

                oomProps = oomAppItem.UserProperties;

                var reminderSeconds = data.ReminderInMinutes;

                // Must run before the reminder is written so the current Outlook value is compared
                // against the last synced value stored in the property.
                var alreadyDefined = HandleUserDefinedField(
                    oomProps,
                    "x-belrevo-utilities-reminder",
                    oomAppItem.ReminderMinutesBeforeStart,
                    reminderSeconds?.ToString());

                // set reminder
                if (!data.SetReminder || (reminderSeconds.HasValue && reminderSeconds.Value < 0))
                {
                    // same meaning as the checkbox is unchecked
                    oomAppItem.ReminderSet = false;
                }
                else if (reminderSeconds.HasValue && oomAppItem.ReminderMinutesBeforeStart != reminderSeconds.Value && !alreadyDefined)
                {
                    // The reminder is only changed when it differs and the user has not taken it
                    // over.
                    oomAppItem.ReminderSet = true;
                    oomAppItem.ReminderMinutesBeforeStart = reminderSeconds.Value;
                }

                // set busycode
                var status = data.BusyStatus;
                // The current Outlook status is converted back to the data enum so its string form
                // matches what was stored from status?.ToString().
                alreadyDefined = HandleUserDefinedField(
                    oomProps,
                    "x-belrevo-utilities-status",
                    OutlookAppointment.ConvertBusyStatus(oomAppItem.BusyStatus),
                    status?.ToString());

                if (status != null && status != OutlookAppointmentBusyStatus.None && !alreadyDefined)
                {
                    oomAppItem.BusyStatus = OutlookAppointment.ConvertBusyStatus(status.Value);
                }
            }
            catch (Exception ex)
            {
                OfficeLogger.Info($"Failed to populate data: {ex}");
            }
            finally
            {
                if (oomProp != null)
                {
                    OfficeApplication.ReleaseComObject(oomProp);
                }

                if (oomProps != null)
                {
                    OfficeApplication.ReleaseComObject(oomProps);
                }
            }
        }

        private static bool IsUserDefinedField(Outlook.AppointmentItem oomAppItem, string propName)
        {
            Outlook.UserProperties? oomProps = null;
            Outlook.UserProperty? userProperty = null;

            try
            {
                oomProps = oomAppItem.UserProperties;
                userProperty = oomProps.Find(propName);
                return userProperty != null &&
                    string.Equals(userProperty.Value as string, _userDefinedField, StringComparison.Ordinal);
            }
            finally
            {
                if (userProperty != null)
                {
                    OfficeApplication.ReleaseComObject(userProperty);
                }

                if (oomProps != null)
                {
                    OfficeApplication.ReleaseComObject(oomProps);
                }
            }
        }

        /// <summary>
        /// When the property has been defined, fill the place with unique identifier and return true.
        /// When not, fill it with the new value and return false.
        /// </summary>
        /// <returns>
        /// True if the field has been filled by unique identifier.
        /// In this case the file has been converted to a user defined field and be synchronized in
        /// belrevo next time.
        /// False if the filed needs update.
        /// In this case the file is completely synchronized to belrevo.
        /// </returns>
        private static bool HandleUserDefinedField(
            Outlook.UserProperties oomProperties, string propName, object existingValue, string? newValue)
        {
            var userDefined = false;
            Outlook.UserProperty? userProperty = null;

            try
            {
                userProperty = oomProperties.Find(propName);

                if (userProperty != null)
                {
                    // Once marked user defined, the property keeps the marker on every later sync.
                    if (string.CompareOrdinal(userProperty.Value, _userDefinedField) == 0)
                    {
                        userDefined = true;
                    }
                    else if (string.CompareOrdinal(userProperty.Value, existingValue.ToString()) != 0)
                    {
                        // User editing is detected
                        userProperty.Value = _userDefinedField;
                        userDefined = true;
                    }
                    else
                    {
                        userProperty.Value = newValue;
                    }
                }
                else
                {
                    // First sync of this field: record the value being written so later edits can
                    // be detected.
                    userProperty = oomProperties.Add(propName, Outlook.OlUserPropertyType.olText);
                    userProperty.Value = newValue;
                }
            }
            catch (Exception ex)
            {
                // On failure the field is treated as not user defined, so the caller may overwrite
                // it.
                OfficeLogger.Error($"Failed to determine if the field is user defined: {ex}");
            }
            finally
            {
                if (userProperty != null)
                {
                    OfficeApplication.ReleaseComObject(userProperty);
                }
            }

            return userDefined;
        }
    }
}
