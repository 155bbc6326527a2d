namespace BelreVo.Utilities.Office.Outlook
{
    using System;
    using System.Collections.Generic;
    using System.Runtime.InteropServices;

    /// <summary>
    /// Factory class to create Outlook COM object types from their parallel
    /// Outlook.Model object type mappings. Use this class to populate
    /// Outlook.Model data structures with data from COM objects.
    /// </summary>
    public class OutlookModelTypeFactory
    {
        // Fetches the email address in SMTP format since sometimes
        // outlook will return an X500 style legacy DN which we do not want.
        private static string FetchEmailAddress(Microsoft.Office.Interop.Outlook.PropertyAccessor propAccessor)
        {
            // Starting from null lets the caller treat both a missing property and an exception as
            // "no SMTP address".
            string emailAddress = null;
            try
            {
                emailAddress = propAccessor.GetProperty(MapiProperty.GetPropertyTagName(0x39FE, 30));
                // The address is lower-cased so comparisons and keys built from it do not depend
                // on the casing Outlook returns.
                emailAddress = emailAddress.ToLowerInvariant();
            }
            catch (Exception ex)
            {
                OfficeLogger.Debug("Unable to find SMTP address: " + ex);
            }

            return emailAddress;
        }

        // Fetch the attendee type and the organizer flag of a recipient.
        private static OutlookMeetingRecipientDetail FetchRecipientDetail(int recipientType, Microsoft.Office.Interop.Outlook.PropertyAccessor propAccessor)
        {
            int recipientFlags = propAccessor.GetProperty(
                MapiProperty.GetPropertyTagName(0x5FFD, 3));
            // Recipient types outside 0 to 3 keep Unknown rather than failing.
            OutlookMeetingAttendeeType attendeeType = OutlookMeetingAttendeeType.Unknown;
            switch (recipientType)
            {
                case 0:
                    // NOTE: type=0 indicates attendee is organizer. 
                    attendeeType = OutlookMeetingAttendeeType.Organizer;
                    break;
                case 1:
                    attendeeType = OutlookMeetingAttendeeType.AttendeeRequired;
                    break;
                case 2:
                    attendeeType = OutlookMeetingAttendeeType.AttendeeOptional;
                    break;
                case 3:
                    attendeeType = OutlookMeetingAttendeeType.Resource;
                    break;
            }

            // Bit 0x0002 of the recipient flags marks the organizer independently of the type, so
            // IsOrganizer may be true even when the type is not 0.
            bool isOrganizer = (recipientFlags & 0x0002) != 0;
            return new OutlookMeetingRecipientDetail { TypeOfAttendee = attendeeType, IsOrganizer = isOrganizer };
        }

        /// <summary>
        /// Create an Outlook Entity from an Outlook recipient.
        /// </summary>
        /// <param name="recipient">Outlook recipient</param>
        /// <param name="asMeetingAttendee">create as meeting attendee</param>
        /// <returns>Outlook entity, null if not found</returns>
        public static OutlookEntity CreateOutlookEntity(Microsoft.Office.Interop.Outlook.Recipient recipient, bool asMeetingAttendee = false)
        {
            // An unresolved recipient is resolved once; if it is still unresolved it cannot supply
            // an address entry and null is returned.
            if (!recipient.Resolved)
            {
                recipient.Resolve();
            }

            if (!recipient.Resolved)
            {
                return null;
            }

            Microsoft.Office.Interop.Outlook.AddressEntry addressEntry = recipient.AddressEntry;

            if (addressEntry == null)
            {
                // should not be possible after Resolve() call
                return null;
            }

            string name = addressEntry.Name;
            string emailAddress = string.Empty;
            string smtpEmailAddress = null;

            Microsoft.Office.Interop.Outlook.PropertyAccessor propAccessor = recipient.PropertyAccessor;
            smtpEmailAddress = OutlookModelTypeFactory.FetchEmailAddress(propAccessor);

            // Recipients without an SMTP address are dropped entirely, so callers only ever
            // receive entities with a non-empty lower-case SMTP address.
            if (string.IsNullOrEmpty(smtpEmailAddress))
            {
                OfficeLogger.Debug("No SMTP address for " + addressEntry.Address);
                OfficeApplication.ReleaseComObject(propAccessor);
                return null;
            }

            // The raw address is kept only for Exchange users and Outlook contacts; for every
            // other entry type emailAddress stays empty and only the SMTP address identifies the
            // entity.
            if (addressEntry.AddressEntryUserType == Microsoft.Office.Interop.Outlook.OlAddressEntryUserType.olExchangeUserAddressEntry ||
                addressEntry.AddressEntryUserType == Microsoft.Office.Interop.Outlook.OlAddressEntryUserType.olOutlookContactAddressEntry)
            {
                emailAddress = addressEntry.Address;
            }

            OutlookEntity outlookEntity = null;
            if (asMeetingAttendee)
            {
                OutlookMeetingRecipientDetail recipDetail = OutlookModelTypeFactory.FetchRecipientDetail(
                    recipient.Type, propAccessor);

                outlookEntity = new OutlookMeetingAttendee(name, emailAddress, smtpEmailAddress, recipDetail);
            }
            else
            {
                outlookEntity = new OutlookEntity(name, emailAddress, smtpEmailAddress);
            }

            // The property accessor is released on both success paths; the accessor is still
            // needed above for the attendee detail, so this release must stay after that call.
            OfficeApplication.ReleaseComObject(propAccessor);
            return outlookEntity;
        }

        /// <summary>
        /// Create an Outlook attachment from an Outlook attachment object.
        /// </summary>
        /// <param name="oomAttachment">Outlook object model attachment</param>
        /// <returns>Outlook attachment object</returns>
        public static OutlookAttachment CreateOutlookAttachment(Microsoft.Office.Interop.Outlook.Attachment oomAttachment)
        {
            string fileName = null;
            // A null file name marks an attachment that IsSupportedAttachment rejects, while
            // index, display name and the inline flag are still filled in.
            if (OutlookItem.IsSupportedAttachment(oomAttachment))
            {
                fileName = oomAttachment.FileName;
            }

            // Position 0 is passed as the final flag, so only attachments at position 0 get it
            // set.
            return new OutlookAttachment(oomAttachment.Index, fileName, oomAttachment.DisplayName, oomAttachment.Position == 0);
        }

        /// <summary>
        /// Fetches the specific property of an oomAttachment
        /// </summary>
        /// <typeparam name="T">type of the returned property</typeparam>
        /// <param name="oomAttachment">The OOM Attachment handle</param>
        /// <param name="pidTagProperty">The property of interest</param>
        /// <param name="propertyType">The type of property being retrieved</param>
        /// <returns>the attachment property</returns>
        public static T GetAttachmentProperty<T>(Microsoft.Office.Interop.Outlook.Attachment oomAttachment, int pidTagProperty, int propertyType)
        {
            // On any failure, including a cast to the wrong T, the default of T is returned, so
            // callers cannot tell a missing property from a genuine default value.
            var result = default(T);
            Microsoft.Office.Interop.Outlook.PropertyAccessor propAccessor = null;
            try
            {
                string propTag = MapiProperty.GetPropertyTagName(pidTagProperty, propertyType);

                propAccessor = oomAttachment.PropertyAccessor;
                result = (T)propAccessor.GetProperty(propTag);
            }
            catch (Exception ex)
            {
                OfficeLogger.Debug(ex);
            }
            finally
            {
                if (propAccessor != null)
                {
                    OfficeApplication.ReleaseComObject(propAccessor);
                }
            }

            return result;
        }

        /// <summary>
        /// Create an Outlook Meeting Attendee from an Outlook recipient.
        /// </summary>
        /// <param name="recipient">Outlook recipient</param>
        /// <returns>Outlook Meeting attendee instance, null if not found</returns>
        public static OutlookMeetingAttendee CreateOutlookMeetingAttendee(Microsoft.Office.Interop.Outlook.Recipient recipient)
        {
            // The cast yields null when CreateOutlookEntity returns null for an unresolved
            // recipient or one without an SMTP address.
            return OutlookModelTypeFactory.CreateOutlookEntity(recipient, true) as OutlookMeetingAttendee;
        }

        /// <summary>
        /// Expands groups into individual attendees
        /// </summary>
        /// <param name="recipient">OOM recipient object to expand</param>
        /// <returns>List of individual attendee.  Null if no attendee or error occurred.</returns>
        public static IList<OutlookMeetingAttendee> ExpandRecipientAsMeetingAttendees(Microsoft.Office.Interop.Outlook.Recipient recipient)
        {
            IList<OutlookMeetingAttendee> attendeeList = null;
            Microsoft.Office.Interop.Outlook.AddressEntry addressEntry = null;
            Microsoft.Office.Interop.Outlook.AddressEntries addressEntryMembers = null;
            Microsoft.Office.Interop.Outlook.PropertyAccessor propAccessor = null;
            Microsoft.Office.Interop.Outlook.Recipient memberRecipient = null;
            try
            {
                addressEntry = recipient.AddressEntry;
                addressEntryMembers = addressEntry.Members;
                // A null Members collection means the recipient is not a group; null is returned
                // so callers can fall back to treating it as a single attendee.
                if (addressEntryMembers == null)
                {
                    return null;
                }

                propAccessor = recipient.PropertyAccessor;

                attendeeList = new List<OutlookMeetingAttendee>();

                // The group's own attendee type and organizer flag are read once and shared by
                // every expanded member, so all members inherit the group's Required, Optional or
                // Resource role.
                OutlookMeetingRecipientDetail recipDetail = OutlookModelTypeFactory.FetchRecipientDetail(
                    recipient.Type, propAccessor);

                foreach (Microsoft.Office.Interop.Outlook.AddressEntry addrEntry in addressEntryMembers)
                {
                    string name = addrEntry.Name;
                    string emailAddress = addrEntry.Address;

                    // Each member is turned back into a session recipient from its address so its
                    // own property accessor can supply the SMTP address that the AddressEntry
                    // alone does not expose here.
                    memberRecipient = recipient.Session.CreateRecipient(emailAddress);
                    if (memberRecipient == null)
                    {
                        continue;
                    }

                    // Resolve is called without checking its result; an unresolved member usually
                    // yields no SMTP address and is skipped by the empty check that follows.
                    memberRecipient.Resolve();  // Cached Exchange adds serverDn as suffix to LegacyDN without resolve.

                    // Get SMTP email address
                    Microsoft.Office.Interop.Outlook.PropertyAccessor memberPropAccessor = memberRecipient.PropertyAccessor;
                    string smtpEmailAddress = OutlookModelTypeFactory.FetchEmailAddress(memberPropAccessor);
                    // Both member COM objects are released inside the loop so each iteration frees
                    // its references before the next CreateRecipient call; the cleared reference
                    // keeps the finally block from releasing the member a second time.
                    OfficeApplication.ReleaseComObject(memberPropAccessor);
                    OfficeApplication.ReleaseComObject(memberRecipient);
                    memberRecipient = null;

                    if (string.IsNullOrEmpty(smtpEmailAddress))
                    {
                        continue;
                    }

                    OutlookMeetingAttendee attendee =
                        new OutlookMeetingAttendee(name, emailAddress, smtpEmailAddress, recipDetail);
                    attendeeList.Add(attendee);
                }
            }
            catch (Exception ex)
            {
                // Any COM failure part-way through is logged and the attendees collected so far
                // are still returned, so a non-null list may be incomplete.
                OfficeLogger.Error("Error expanding recipients: " + ex);
            }
            finally
            {
                if (memberRecipient != null)
                {
                    OfficeApplication.ReleaseComObject(memberRecipient);
                }

                if (propAccessor != null)
                {
                    OfficeApplication.ReleaseComObject(propAccessor);
                }

                if (addressEntryMembers != null)
                {
                    OfficeApplication.ReleaseComObject(addressEntryMembers);
                }

                if (addressEntry != null)
                {
                    OfficeApplication.ReleaseComObject(addressEntry);
                }
            }

            return attendeeList;
        }

        // Convert MAPI PR_ACCESS flags into our abstracted Outlook access flags.
        private static OutlookAccessFlags ConvertMsOutlookAccessFlag(int msOutlookAccessFlag)
        {
            // Bits outside 0x01 to 0x20 are ignored, so unknown access bits never reach the
            // abstracted flags.
            OutlookAccessFlags accessFlags = 0;

            if ((msOutlookAccessFlag & 0x01) != 0)
            {
                accessFlags |= OutlookAccessFlags.Modify;
            }

            if ((msOutlookAccessFlag & 0x02) != 0)
            {
                accessFlags |= OutlookAccessFlags.Read;
            }

            if ((msOutlookAccessFlag & 0x04) != 0)
            {
                accessFlags |= OutlookAccessFlags.Delete;
            }

            if ((msOutlookAccessFlag & 0x08) != 0)
            {
                accessFlags |= OutlookAccessFlags.CreateHierarchy;
            }

            if ((msOutlookAccessFlag & 0x10) != 0)
            {
                accessFlags |= OutlookAccessFlags.CreateContents;
            }

            if ((msOutlookAccessFlag & 0x20) != 0)
            {
                accessFlags |= OutlookAccessFlags.CreateAssociated;
            }

            return accessFlags;
        }

        // Convert MAPI PR_RIGHTS flags into our abstracted Outlook rights flags.
        private static OutlookRightsFlags ConvertMsOutlookRightsFlag(int msOutlookRightsFlag)
        {
            // The raw negative constant is compared before any bit test because, as a signed int,
            // it has many bits set and would otherwise map to almost every rights flag; returning
            // None here means no rights are reported for folders that refuse access.
            if (msOutlookRightsFlag == -2147221233)
            {
                // This special value indicates a permission error like the caller has no access
                // to the folder.  It is also possible that the Outlook object did not have a
                // valid permission value but that is rare.  An example of a folder like this is
                // the "\\Public Folders\All Public Folders" folder in the user's mailbox or
                // access to a mailbox the user does not own.  Use raw value to avoid unchecked.
                return OutlookRightsFlags.None;
            }

            // Bit 0x004 is not mapped, so it never sets a rights flag.
            OutlookRightsFlags rightsFlags = OutlookRightsFlags.None;

            if ((msOutlookRightsFlag & 0x001) != 0)
            {
                rightsFlags |= OutlookRightsFlags.ReadAny;
            }

            if ((msOutlookRightsFlag & 0x002) != 0)
            {
                rightsFlags |= OutlookRightsFlags.Create;
            }

            if ((msOutlookRightsFlag & 0x008) != 0)
            {
                rightsFlags |= OutlookRightsFlags.EditOwned;
            }

            if ((msOutlookRightsFlag & 0x010) != 0)
            {
                rightsFlags |= OutlookRightsFlags.DeleteOwned;
            }

            if ((msOutlookRightsFlag & 0x020) != 0)
            {
                rightsFlags |= OutlookRightsFlags.EditAny;
            }

            if ((msOutlookRightsFlag & 0x040) != 0)
            {
                rightsFlags |= OutlookRightsFlags.DeleteAny;
            }

            if ((msOutlookRightsFlag & 0x080) != 0)
            {
                rightsFlags |= OutlookRightsFlags.CreateSubFolder;
            }

            if ((msOutlookRightsFlag & 0x100) != 0)
            {
                rightsFlags |= OutlookRightsFlags.FolderOwner;
            }

            if ((msOutlookRightsFlag & 0x200) != 0)
            {
                rightsFlags |= OutlookRightsFlags.FolderContact;
            }

            if ((msOutlookRightsFlag & 0x400) != 0)
            {
                rightsFlags |= OutlookRightsFlags.FolderVisible;
            }

            return rightsFlags;
        }

        /// <summary>
        /// For special cases there is a need to ignore the OOM PidTagRights property but
        /// instead it is assumed all rights are available.  Some of those cases are:
        ///   All public delegate subfolders under the default public folder in the store
        ///   for delegate with read-only access to the user's mailbox.
        ///   All appointments under the public folder referenced in first bullet.
        ///   The subfolder of the shared default calendar.
        /// </summary>
        /// <param name="folder">The folder to check</param>
        /// <returns>TRUE if must ignore PR_RIGHTS so actually has full access.</returns>
        public static bool IgnorePidTagRights(Microsoft.Office.Interop.Outlook.MAPIFolder folder)
        {
            Microsoft.Office.Interop.Outlook.NameSpace ns = null;
            Microsoft.Office.Interop.Outlook.Accounts accounts = null;
            try
            {
                // SharePoint and internet calendar folders never get the full-access override;
                // this check runs first because those folders are also skipped by GetFolderRights.
                if (folder.IsSharePointFolder || folder.FolderPath.StartsWith("\\\\Internet Calendars"))
                {
                    return false;
                }

                // The major version decides which of the following special cases apply; for
                // example 14 enables the data-file and default-store rules.
                int oomVersion = OfficeAppInfo.ExtractMajorVersion(folder.Application.Version);

                // Office 2010 data file stores in MAPI have PR_RIGHTS equal to zero.
                if ((oomVersion == 14) &&
                    folder.FolderPath.StartsWith("\\\\Outlook Data File"))
                {
                    return true;
                }

                ns = folder.Session;
                if (oomVersion == 14 &&
                    ns.DefaultStore.StoreID == folder.StoreID)
                {
                    // Office 2010 is returning PR_RIGHTS incorrectly for the Inbox under the mailbox.
                    return true;
                }

                // 2007 - Do not want to actualize folder.Store: expensive.
                accounts = ns.Accounts;
                // With no accounts configured there is nothing to compare the folder's store
                // against, so full access is assumed.
                if (accounts.Count == 0)
                {
                    return true;
                }

                // The loop is dynamic so the account's DeliveryStore is reached through late
                // binding; a folder in any account's delivery store is treated as the user's own
                // and gets full access.
                foreach (dynamic account in accounts)
                {
                    if (account.DeliveryStore.StoreID == folder.StoreID)
                    {
                        return true;
                    }
                }
            }
            catch (Exception ex)
            {
                // Any failure while checking falls through to return false, so errors keep
                // PR_RIGHTS in force rather than granting full access.
                OfficeLogger.Error("Determining if PidTagRights must be ignored failed: " + ex);
            }
            finally
            {
                if (accounts != null)
                {
                    OfficeApplication.ReleaseComObject(accounts);
                }

                if (ns != null)
                {
                    OfficeApplication.ReleaseComObject(ns);
                }
            }

            return false;
        }

        /// <summary>
        /// Get folder permissions from the PR_RIGHTS property.
        /// </summary>
        /// <param name="oomFolder">Outlook object model folder arg</param>
        /// <returns>Outlook folder permissions or null if not found</returns>
        public static OutlookFolderPermissions GetFolderRights(Microsoft.Office.Interop.Outlook.MAPIFolder oomFolder)
        {
            // The null check comes first because the other two conditions dereference the folder.
            if (oomFolder == null ||
                oomFolder.IsSharePointFolder ||
                oomFolder.FolderPath.StartsWith("\\\\Internet Calendars"))
            {
                // Skip internet calendar - no permission properties - will crash when trying to implicit unbox null value.
                return null;
            }

            OutlookFolderPermissions permissions = null;
            Microsoft.Office.Interop.Outlook.PropertyAccessor propAccessor = null;

            try
            {
                propAccessor = oomFolder.PropertyAccessor;

                // NOTE: Cannot request these flags individually because Outlook will fallback to CDO.dll which can fail with "not found" error.
                // Three properties can be tested using this permissions container:
                //    - PidTagAccess
                //    - PidTagRights
                //    - PidTagAccessLevel (see http://msdn.microsoft.com/en-us/library/bb408434(EXCHG.10).aspx)
                string accessPropertyNameW = MapiProperty.GetPropertyTagName(0x0FF4, 3);
                string accessLevelPropertyNameW = MapiProperty.GetPropertyTagName(0x0FF7, 3);
                string rightsPropertyNameW = MapiProperty.GetPropertyTagName(0x6639, 3);

                string[] propertyNames = { accessPropertyNameW, accessLevelPropertyNameW, rightsPropertyNameW };

                // All permission properties are fetched in one GetProperties call; the result is
                // indexed by position, so propertyValues[0], [1] and [2] follow the order of
                // propertyNames, and reordering that array changes which value feeds which field.
                dynamic propertyValues = propAccessor.GetProperties(propertyNames);
                OutlookFolderPermissions folderPermissions = new OutlookFolderPermissions();

                // A missing or non-integer value makes the cast throw, which lands in the catch
                // and returns null rather than a partly filled permissions object.
                folderPermissions.Access = ConvertMsOutlookAccessFlag((int)propertyValues[0]);
                // Only an access level of exactly 1 counts as modifiable; any other value,
                // including 0, leaves CanBeModified false.
                folderPermissions.CanBeModified = propertyValues[1] == 1;
                folderPermissions.Rights = ConvertMsOutlookRightsFlag((int)propertyValues[2]);

                // Handle special cases where Outlook exposes incorrect property values.
                folderPermissions.IgnoreRights = IgnorePidTagRights(oomFolder);
                permissions = folderPermissions;
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
            finally
            {
                if (propAccessor != null)
                {
                    OfficeApplication.ReleaseComObject(propAccessor);
                }
            }

            return permissions;
        }

        /// <summary>
        /// Get appointment permissions from the appointment item.
        /// </summary>
        /// <param name="oomAppointmentItem">Outlook object model appointment item</param>
        /// <returns>Outlook appointment permissions or null if not found</returns>
        public static OutlookAppointmentPermissions GetAppointmentRights(Microsoft.Office.Interop.Outlook.AppointmentItem oomAppointmentItem)
        {
            if (oomAppointmentItem == null)
            {
                return null;
            }

            OutlookAppointmentPermissions permissions = null;
            Microsoft.Office.Interop.Outlook.PropertyAccessor propAccessor = null;

            try
            {
                propAccessor = oomAppointmentItem.PropertyAccessor;

                // NOTE: Cannot request these flags individually because Outlook will fallback to CDO.dll which can fail with "not found" error.
                // Two properties can be tested using this permissions container:
                //    - PidTagAccess
                //    - PidTagAccessLevel
                string accessPropertyNameW = MapiProperty.GetPropertyTagName(0x0FF4, 3);
                string accessLevelPropertyNameW = MapiProperty.GetPropertyTagName(0x0FF7, 3);

                string[] propertyNames = { accessPropertyNameW, accessLevelPropertyNameW };

                dynamic propertyValues = propAccessor.GetProperties(propertyNames);

                OutlookAppointmentPermissions appointmentPermissions = new OutlookAppointmentPermissions();

                appointmentPermissions.Access = OutlookModelTypeFactory.ConvertMsOutlookAccessFlag((int)propertyValues[0]);
                appointmentPermissions.CanBeModified = propertyValues[1] == 1;
                permissions = appointmentPermissions;
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
            finally
            {
                if (propAccessor != null)
                {
                    OfficeApplication.ReleaseComObject(propAccessor);
                }
            }

            return permissions;
        }

        /// <summary>
        /// Creates an OutlookObjKey from an OOM MAPIFolder object.
        /// </summary>
        /// <param name="oomFolder">OOM object for the folder in question.</param>
        /// <returns>OutlookObjkey that can be used to fetch OutlookFolder object.</returns>
        public static OutlookObjKey MakeFolderKey(Microsoft.Office.Interop.Outlook.MAPIFolder oomFolder)
        {
            // The "[F]" prefix on the entry id marks the key as a folder key, keeping it apart
            // from item keys built from the same store.
            return new OutlookObjKey(oomFolder.StoreID, "[F]" + oomFolder.EntryID);
        }

        /// <summary>
        /// Enumerate the items in a folder.
        /// </summary>
        /// <param name="oomFolder">OOM object for the folder in question.</param>
        /// <param name="filter">optional filter.  null if not filtering.</param>
        /// <returns>List of folder items.</returns>
        public static IList<OutlookObjKey> EnumerateInFolder(
                Microsoft.Office.Interop.Outlook.Folder oomFolder, 
                IFolderFilter filter = null)
        {
            IList<OutlookObjKey> items = new List<OutlookObjKey>();
            try
            {
                OutlookObjKey folderKey = OutlookModelTypeFactory.MakeFolderKey(oomFolder);
                using (OutlookFolder outlookFolder = new OutlookFolder(folderKey, oomFolder))
                {
                    // Child keys are added before the folder's own key, so when the folder matches
                    // the filter it is always the last entry.
                    foreach (OutlookObjKey key in outlookFolder.EnumerateChildren(filter))
                    {
                        items.Add(key);
                    }

                    // Without a filter the folder itself is never added, only its children.
                    if (filter != null && filter.IsMatch(outlookFolder))
                    {
                        // If folder is included then add it to the list
                        items.Add(folderKey);
                    }
                }
            }
            catch (Exception ex)
            {
                // A failure is logged as a warning and whatever keys were gathered so far are
                // returned, so the list may be partial but is never null.
                OfficeLogger.Warn(ex);
            }

            return items;
        }
    }
}
