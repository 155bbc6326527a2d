using System;
using System.Globalization;
using System.IO;
using System.Text;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office;
using BelreVo.Utilities.Office.Outlook;

namespace BelreVo.Chronos.Services.Research
{
    /// <summary>
    /// This adapter is used to store, update and fetch the individual research entries within an Outlook item
    /// pertaining to a single research meeting. There can only ever be one research item for a meeting.
    /// </summary>
    public class ResearchMeetingAdapter
    {
        private const string TempFilenamePrefix = "BelreVoResearch";
        private const string AttachmentFilenameExtension = "txt";
        private const string AttachmentDisplayPrefix = "[BelreVo Research Meeting]";

        private readonly OutlookAppointment _appointment;

        /// <summary>
        /// Encapsulate code to create a temporary file containing the research meeting content
        /// </summary>
        /// <param name="content">XML snippet representing the meeting</param>
        /// <returns></returns>
        private static string GenerateTempAttachmentFile(string content)
        {
            // The temp file is written before being attached; a failed write is logged and null
            // is returned.
            string path = Exporting.GetTemporaryFilePath(TempFilenamePrefix, AttachmentFilenameExtension);
            try
            {
                File.WriteAllText(path, content);
            }
            catch (Exception e)
            {
                OfficeLogger.Error(e);
                return null;
            }
            return path;
        }

        private static string BuildAttachmentDisplayName(OutlookAppointment app)
        {
            StringBuilder sb = new StringBuilder(AttachmentDisplayPrefix);
            // The key timestamp is appended when present, so each appointment gets its own
            // attachment name, for example "[BelreVo Research Meeting]_KEY.txt"; without one the
            // name is the bare prefix plus ".txt".
            string keyTimeStamp = app.KeyTimeStamp;
            if (!string.IsNullOrEmpty(keyTimeStamp))
            {
                sb.Append('_');
                sb.Append(keyTimeStamp);
            }
            sb.Append('.');
            sb.Append(AttachmentFilenameExtension);
            return sb.ToString();
        }

        private static IAttachmentFilter GetAttachmentFilter(OutlookAppointment appointment)
        {
            return new HiddenAttachmentFilter(BuildAttachmentDisplayName(appointment));
        }

        /// <summary>
        /// Produces an attachment filter that will exclude all old file attachments in the event sync does not work as expected.
        /// </summary>
        /// <returns></returns>
        public static IAttachmentFilter GetExcludeAllAttachmentFilter()
        {
            // Matches every attachment except hidden ones named with the research prefix and
            // extension, so copying with this filter leaves research data behind.
            return new ExcludeAllAttachmentFilter(AttachmentDisplayPrefix, AttachmentFilenameExtension);
        }

        /// <summary>
        /// Create an adapter for the given appointment
        /// </summary>
        /// <param name="appointment">The OOM Outlook Item (AppointmentItem) on which to operate</param>
        public ResearchMeetingAdapter(OutlookAppointment appointment)
        {
            _appointment = appointment;
        }

        /// <summary>
        /// Research data is stored on the series master when the appointment belongs to one; the
        /// series wrapper is disposed after the action, even if it throws.
        /// </summary>
        private void UpdateAttachmentsContainer(Action<OutlookAppointment> updateAction)
        {
            OutlookAppointment series = _appointment.Series;
            if (series != null)
            {
                try
                {
                    updateAction(series);
                }
                finally
                {
                    series.Dispose();
                    series = null;
                }
            }
            else
            {
                updateAction(_appointment);
            }
        }

        /// <summary>
        /// Clears all the attachments of type <c>AttachmentDisplayPrefix+DisplayExtension</c> for the subject item
        /// </summary>
        public void ClearResearchData()
        {
            UpdateAttachmentsContainer(delegate(OutlookAppointment item)
            {
                item.RemoveAttachments(GetAttachmentFilter(_appointment));
            });
        }

        /// <summary>
        /// Retrieve the XML string for the research content found in the OOM item
        /// </summary>
        /// <returns>The research content as an XML string snippet</returns>
        public string FetchResearchData()
        {
            string fileToString = null;
            // Reads from the series master when there is one, which is the same place
            // ClearResearchData and SetResearchData write to.
            OutlookAppointment series = _appointment.Series;
            try
            {
                // The name comes from the occurrence's own timestamp, so a lookup on the series
                // master only matches when the two timestamps agree.
                IAttachmentFilter matchAttachmentFilter = GetAttachmentFilter(_appointment);
                OutlookAppointment saveTo = series ?? _appointment;
                var matchingList = saveTo.FetchAttachmentList(matchAttachmentFilter);
                if (matchingList != null && matchingList.Count > 0)
                {
                    // Only the first matching attachment is read; SetResearchData removes old
                    // matches before adding, so there should be at most one.
                    fileToString = saveTo.FetchAttachmentContents(matchingList[0], OutlookItem.PlainFileTransformer);
                }
            }
            finally
            {
                if (series != null)
                {
                    series.Dispose();
                }
            }
            return fileToString;
        }

        /// <summary>
        /// Store the research meeting content string in the Outlook item. The string is expected to be an xml snippet.
        /// </summary>
        /// <param name="content">The xml snippet to store</param>
        /// <returns>True on success, false on failure</returns>
        public bool SetResearchData(string content)
        {
            string tempFile = GenerateTempAttachmentFile(content);
            if (string.IsNullOrEmpty(tempFile))
            {
                return false;
            }
            bool retVal = false;
            try
            {
                var attachmentFilter = GetAttachmentFilter(_appointment);
                // Existing matches are removed before the new attachment is added, which keeps a
                // single research attachment per appointment.
                UpdateAttachmentsContainer(delegate(OutlookAppointment item)
                {
                    item.RemoveAttachments(attachmentFilter);
                });
                // The attachment is added as hidden, which the filters require for it to be
                // matched later.
                OutlookAttachment attachment = new OutlookAttachment(tempFile, BuildAttachmentDisplayName(_appointment), true);
                UpdateAttachmentsContainer(delegate(OutlookAppointment item)
                {
                    item.AddAttachment(attachment);
                });
                retVal = true;
            }
            finally
            {
                // The temp file is always deleted, whether or not attaching succeeded.
                Exporting.DeleteTempFile(tempFile);
            }
            return retVal;
        }

        /// <summary>
        /// Test if the given item contains research. If true, you should be able to FetchResearchData without error.
        /// </summary>
        /// <returns>True if the item contains research, false otherwise</returns>
        public bool HasResearchData()
        {
            // Looks where FetchResearchData reads: on the series master when there is one.
            var matchAttachFilter = GetAttachmentFilter(_appointment);
            bool hasResearchData = false;
            UpdateAttachmentsContainer(delegate(OutlookAppointment item)
            {
                var matchingList = item.FetchAttachmentList(matchAttachFilter);
                hasResearchData = matchingList !=null && matchingList.Count > 0;
            });
            return hasResearchData;
        }


        private class HiddenAttachmentFilter : IAttachmentFilter
        {
            private readonly string _matchingFilename;

            public HiddenAttachmentFilter(string matchingFilename)
            {
                _matchingFilename = matchingFilename;
            }

            public bool IsMatch(OutlookAttachment attachment)
            {
                if (!attachment.IsHidden)
                {
                    return false;
                }
                // An ordinal, case sensitive comparison on the full display name.
                return string.CompareOrdinal(_matchingFilename, attachment.DisplayName) == 0;
            }
        }

        private class ExcludeAllAttachmentFilter : IAttachmentFilter
        {
            private readonly string _exclusionPrefix;
            private readonly string _exclusionExtension;
            public ExcludeAllAttachmentFilter(string exclusionPrefix, string exclusionExtension)
            {
                _exclusionPrefix = exclusionPrefix;
                _exclusionExtension = "." + exclusionExtension;
            }
            public bool IsMatch(OutlookAttachment attachment)
            {
                if (!attachment.IsHidden)
                {
                    return true;
                }
                string displayName = attachment.DisplayName;
                // Prefix and extension checks are case sensitive and use invariant culture.
                if (!displayName.StartsWith(_exclusionPrefix, false, CultureInfo.InvariantCulture))
                {
                    return true;
                }
                return !displayName.EndsWith(_exclusionExtension, false, CultureInfo.InvariantCulture);
            }
        }
    }
}
