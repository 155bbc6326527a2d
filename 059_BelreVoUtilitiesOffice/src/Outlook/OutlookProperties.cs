using System;

namespace BelreVo.Utilities.Office.Outlook
{
    /// <summary>
    /// Class that maintains appointment permissions/access for this outlook instance
    /// </summary>
    public class OutlookAppointmentPermissions
    {
        /// <summary>
        /// Get or Set flags for overall appointment access
        /// </summary>
        public OutlookAccessFlags Access { get; set; }

        /// <summary>
        /// Get or Set boolean indicator if access permissions require modification
        /// </summary>
        public bool CanBeModified { get; set; }

        /// <summary>
        /// Tostring
        /// </summary>
        public override string ToString()
        {
            // Example output: "[Can NOT be modified - " followed by the Access flags and "]".
            var sb = new System.Text.StringBuilder();

            sb.Append("[");

            if (CanBeModified)
                sb.Append("Can be modified");
            else
                sb.Append("Can NOT be modified");

            sb.Append(" - ");

            sb.Append(Access);

            sb.Append("]");

            return sb.ToString();
        }
    }

    /// <summary>
    /// Class that maintains folder permissions/access for this outlook instance
    /// </summary>
    public class OutlookFolderPermissions
    {
        /// <summary>
        /// Get or Set flags for overall folder access
        /// </summary>
        public OutlookAccessFlags Access { get; set; }

        /// <summary>
        /// Get or Set boolean indicator if access permissions require modification
        /// </summary>
        public bool CanBeModified { get; set; }

        /// <summary>
        /// Get or Set folder rights selected by the user
        /// </summary>
        public OutlookRightsFlags Rights { get; set; }

        /// <summary>
        /// Determine if we should ignore rights
        /// </summary>
        /// <remarks>
        /// Runs through the checklist to determine if we need to ignore rights
        /// </remarks>
        public bool IgnoreRights { get; set; }

        /// <summary>
        /// Determine if we have enough rights to edit and own
        /// </summary>
        public bool AreEnoughToSync => IgnoreRights || ((Rights & OutlookRightsFlags.FolderVisible) != 0 && (Rights & OutlookRightsFlags.ReadAny) != 0 && (Rights & OutlookRightsFlags.Create) != 0 && (Rights & OutlookRightsFlags.EditOwned) != 0 && (Rights & OutlookRightsFlags.DeleteOwned) != 0 && (Rights & OutlookRightsFlags.FolderOwner) != 0);

        /// <summary>
        /// Extracts rights that are missing based on the rights variable
        /// </summary>
        public string MissingRightsToSync
        {
            get
            {
                // Ignored rights report nothing missing, matching AreEnoughToSync being true.
                if (IgnoreRights)
                    return string.Empty;
                var missingRights = new System.Collections.Generic.List<string>();

                // Checked in the same order and with the same six flags as AreEnoughToSync; keep
                // the two lists in step.
                if ((Rights & OutlookRightsFlags.FolderVisible) == 0)
                    missingRights.Add("See");
                if ((Rights & OutlookRightsFlags.ReadAny) == 0)
                    missingRights.Add("Read");
                if ((Rights & OutlookRightsFlags.Create) == 0)
                    missingRights.Add("Create");
                if ((Rights & OutlookRightsFlags.EditOwned) == 0)
                    missingRights.Add("Edit");
                if ((Rights & OutlookRightsFlags.DeleteOwned) == 0)
                    missingRights.Add("Delete");
                if ((Rights & OutlookRightsFlags.FolderOwner) == 0)
                    missingRights.Add("Own");

                // Example: "Read, Create, Own" becomes "Read, Create and Own"; a single name stays
                // as is and none gives an empty string.
                string rightsStr = string.Join(", ", missingRights);
                int lastComma = rightsStr.LastIndexOf(", ", StringComparison.Ordinal);
                if (lastComma != -1)
                    rightsStr = rightsStr.Remove(lastComma, ", ".Length).Insert(lastComma, " and ");
                return rightsStr;
            }
        }
    }
}
