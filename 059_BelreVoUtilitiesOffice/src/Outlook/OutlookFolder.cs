using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace BelreVo.Utilities.Office.Outlook {
	using Outlook = Microsoft.Office.Interop.Outlook;

	/// <summary>
	/// Outlook folder implementation
	/// </summary>
	public class OutlookFolder : OutlookObj {
		/// <summary>
		/// Underlying Office Model Model Object Getter/Setter
		/// </summary>
		protected override dynamic OutlookModelObject
		{
			get { return _oomFolder; }
			set { _oomFolder = value; }
		}
		private Outlook.Folder _oomFolder;

		/// <summary>
		/// Outlook Object Type
		/// </summary>
		public override OutlookObjType Type { get { return OutlookObjType.Folder; } }

		/// <summary>
		/// The default information type for the folder
		/// </summary>
		public String DefaultMessageClass { get { return _oomFolder.DefaultMessageClass; } }

		/// <summary>
		/// Outlook path for this folder
		/// </summary>
		public String Path { get { return _oomFolder.FullFolderPath; } }

		/// <summary>
		/// The permissions that exist for this folder
		/// </summary>
		public OutlookFolderPermissions Permissions { get { return OutlookModelTypeFactory.GetFolderRights(_oomFolder); } }

		/// <summary>
		/// Determines whether or not this folder exists, or was deleted
		/// </summary>
		public bool Exists
		{
			get
			{
				try
				{
					if (String.IsNullOrEmpty(Path))
						return false;

					// ParseFolderPath splits the full path, so index 1 is the top folder below the
					// store root; any folder under Deleted Items counts as gone.
					string[] parts = OutlookApplication.ParseFolderPath(this.Path);

					// make sure we have 2 parts or more
					if (parts != null
						&& parts.Length >= 2
						&& parts[1] == "Deleted Items"
						)
						return false;

					return true;
				}
				catch
				{
					// Reading the path of a deleted or unreachable folder can throw, and that is
					// treated as not existing rather than passed on.
					return false;
				}
			}
		}

		/// <summary>
		/// Determines whether or not this folder is a shared calendar (secondary calendar)
		/// </summary>
		public bool IsSharedCalendar
		{
			get
			{
				// We consider secondary calendars those that are not from the primary account,
				//  in other words, those that are not prefixed by '\\'. We currently know no other way.

				if (this.Path.StartsWith(@"\\"))
					return false;
				else
					return true;
			}
		}

		/// <summary>
		/// The underlying Outlook Name
		/// </summary>
		public String Name { get { return _oomFolder.Name; } }

		/// <summary>
		/// OutlookEntity Owner of this folder
		/// </summary>
		public OutlookEntity Owner
		{
			get
			{
				OutlookEntity owner = null;
				Outlook.Recipient recipient = null;

				// attempt to find the owner by the ID of the store of the folder
				try
				{
					// The store ID is a hex string, which is why the marker is searched for as hex
					// text and compared ignoring case.
					string entryId = _oomFolder.StoreID;
					if (!String.IsNullOrEmpty(entryId))
					{
						// exchange owner IDs in store IDs are prefixed by '2F6F3D'
						int ownerIndex = entryId.IndexOf("2F6F3D", StringComparison.InvariantCultureIgnoreCase);
						// Stores without the marker, such as non-Exchange stores, leave the owner
						// null.
						if (ownerIndex >= 0)
						{
							// extract the hex digits of the owner's ID
							String ownerId = OutlookApplication.ExtractHexDigString(entryId.Substring(ownerIndex));

							// create a recipient for the owner
							recipient = _oomFolder.Application.Session.CreateRecipient(ownerId);

							if (recipient != null)
								owner = OutlookModelTypeFactory.CreateOutlookEntity(recipient, false);
						}
					}
				}
				catch (Exception x)
				{
					// Any failure is logged and yields a null owner, so callers of Owner must
					// handle null.
					OfficeLogger.Error(x);
				}
				finally
				{
					// don't leave stale references around
					if (recipient != null)
						OfficeApplication.ReleaseComObject(recipient);
				}

				// The recipient is released in finally, so the entity is built from it before that
				// release.
				return owner;
			}
		}

		/// <summary>
		/// The name of the folder as shown in the calendar navigator in outlook
		/// </summary>
		public string NameAsNavigationPane
		{
			get
			{
				string calendarName = null;
				Outlook.Store calStore = null;
				try
				{
					// ***IMPORTANT***
					// In the outlook navigator user calendars are name of teh owner as a user
					// These don't show up in the MAPI APIs so we need to synthesize the name
					calStore = _oomFolder.Store;
					// With no store object the name is synthesized from the owner: "Calendar"
					// becomes just the owner's name, any other folder becomes "Owner - Folder".
					if (calStore == null)
					{
						if (string.CompareOrdinal(this.Name, "Calendar") == 0)
						{
							// Owner can be null here, in which case this throws, is logged below
							// and the property returns null.
							calendarName = this.Owner.Name;
						}
						else
						{
							calendarName = this.Owner.Name + " - " + this.Name;
						}
					}
					else if (calStore.ExchangeStoreType == Outlook.OlExchangeStoreType.olPrimaryExchangeMailbox ||
						// Allow fallback to this case
						// olNotExchange just indicates that the calendar item doesn't belong to a public store or exchange email account
						calStore.ExchangeStoreType == Outlook.OlExchangeStoreType.olNotExchange)
					{
						// Folders in the user's own mailbox, or outside Exchange, show their own
						// folder name unchanged.
						calendarName = this.Name;
					}
					else
					{
						// For other Exchange stores only a folder named exactly "Calendar" is
						// shown under its owner's name, because every shared default calendar
						// carries that same name.
						if (string.CompareOrdinal(this.Name, "Calendar") == 0)
						{
							calendarName = this.Owner.Name;
						}
						else
						{
							calendarName = this.Name;
						}
					}
				}
				catch (Exception x)
				{
					OfficeLogger.Error("Unable to build calendar name: " + x);
				}
				finally
				{
					if (calStore != null)
						OfficeApplication.ReleaseComObject(calStore);
				}
				// Null when building the name failed.
				return calendarName;
			}
		}

		/// <summary>
		/// Construct a Folder instance
		/// </summary>
		public OutlookFolder(OutlookObjKey key, Outlook.Folder oomFolder) : base(key)
		{
			_oomFolder = oomFolder;
		}

		#region OutlookFolder Public Methods

		/// <summary>
		/// Enumerate the objects in this folder, optionally filtered
		/// Caller is responsible for assuring that the outlookApp is closed!!!
		/// </summary>
		/// <returns>List of outlook objects</returns>
		public IList<OutlookObjKey> EnumerateChildren(IFolderFilter filter = null)
		{
			IList<OutlookObjKey> objKeys = new List<OutlookObjKey>();
			try
			{
				// Only the direct sub-folders are walked, never this folder's own items; each
				// sub-folder's keys are appended in the order Outlook returns them.
				foreach (Outlook.Folder folder in _oomFolder.Folders)
				{
					IList<OutlookObjKey> list = OutlookModelTypeFactory.EnumerateInFolder(folder, filter);
					foreach (OutlookObjKey objKey in list)
					{
						objKeys.Add(objKey);
					}
				}
			}
			catch (Exception x)
			{
				OfficeLogger.Error(x);
			}
			// On error the keys gathered so far are returned, so a partial list is possible.
			return objKeys;
		}

		/// <summary>
		/// Create an appointment in this folder
		/// </summary>
		/// <param name="data">Data to populate the appointment with. Note the values for this dictionary can be DateTime or string depending on the property</param>
		/// <returns>OutlookObjKey object or null if appointment is not created</returns>
		public OutlookObjKey CreateAppointment(IAppointmentData data)
		{
			// Null is returned both when the wrapper no longer holds a folder, as after cleanup,
			// and when creation fails.
			Outlook.Folder folder = this.OutlookModelObject as Outlook.Folder;
			if (folder == null)
				return null;

			Outlook.AppointmentItem apptItem = null;
			OutlookObjKey key = null;
			try
			{
				// create the outlook item and save it to the outlook store
				apptItem = (Outlook.AppointmentItem)folder.Items.Add(Outlook.OlItemType.olAppointmentItem);

				// populate the item with base data and any user data
				OutlookBulkData.PopulateOomAppointmentWithUserProperty(apptItem, data);

				// Save the changes to outlook
				apptItem.Save();

				// create the object key
				key = new OutlookObjKey(apptItem.Parent.StoreID, apptItem.EntryID);
			}
			catch (Exception x)
			{
				// A failure after Add, for example during Save, can leave the item unsaved while
				// the caller receives a null key.
				OfficeLogger.Info(x);
			}
			finally
			{
				// release the hold we have on inner objects
				if (apptItem != null)
					OfficeApplication.ReleaseComObject(apptItem);
			}

			return key;
		}

		/// <summary>
		/// Fetch appointments from a folder using a query
		/// </summary>
		/// <param name="query">The query object that is used to query the outlook folder</param>
		/// <returns></returns>
		public IDictionary<string, OutlookObjKey> FetchAppointments(IFolderQuery query)
		{
			Outlook.Folder folder = this.OutlookModelObject as Outlook.Folder;
			if (folder == null)
				return null;

			// The store ID is read once so each key does not need another COM call on the item's
			// parent.
			string storeId = folder.StoreID;
			IDictionary<string, OutlookObjKey> items = new Dictionary<string, OutlookObjKey>();
			Outlook.Items outItems = null;
			Outlook.Items restrictedTo = null;
			try
			{
				outItems = folder.Items;
				restrictedTo = outItems.Restrict(query.QueryString);
				foreach (object restrictItem in restrictedTo)
				{
					if (restrictItem is Outlook.AppointmentItem)
					{
						var item = restrictItem as Outlook.AppointmentItem;
						string id = query.DetermineId(item);
						// An empty id aborts the whole fetch and returns null, since one missing
						// id makes the map unusable for bulk operations.
						if (!string.IsNullOrEmpty(id))
						{
							// inner dynamic object referenced by GlobalAppointmentID is getting released below, so cache these values
							OutlookObjKey apptKey = new OutlookObjKey(storeId, item.EntryID);
							if (!items.ContainsKey(id))
								items.Add(id, apptKey);
							else
							{
								// Repeated ids get numbered suffixes, e.g. "X", then
								// "X-duplicate1", then "X-duplicate2", so no entry is dropped.
								string newDupKey = id + "-duplicate";
								int dupCount = 1;
								while (items.ContainsKey(newDupKey + dupCount.ToString()))
									++dupCount;
								items.Add(newDupKey + dupCount.ToString(), apptKey);
							}
						}
						else
						{
							// if we could not retrieve some of the ids (not always possible for recurring items) we cannot do bulk operations
							items = null;
							// The item is not released after break; only items handled by the full
							// loop body are released below.
							break;
						}
					}
					// release the inline referenced items
					OfficeApplication.ReleaseComObject(restrictItem); // do NOT set to null otherwise we will release a second time
				}
			}
			catch (Exception x)
			{
				// On an exception null is returned, since a partial map is unusable for bulk operations.
				OfficeLogger.Info(x);
				items = null;
			}
			finally
			{
				// release the inner ones we also hold a grip to
				if (restrictedTo != null)
					OfficeApplication.ReleaseComObject(restrictedTo);

				if (outItems != null)
					OfficeApplication.ReleaseComObject(outItems);
			}

			return items;
		}

		/// <summary>
		/// Show the folder
		/// </summary>
		/// <param name="oomInterface">The outlook interface from which to show this folder</param>
		/// <returns>true if successful</returns>
		public bool Show(object oomInterface)
		{
			// Stays false when the argument is not an Explorer.
			bool hr = false;
			try
			{
				Outlook.Explorer oomExplorer = oomInterface as Outlook.Explorer;
				if (oomExplorer != null)
				{
					oomExplorer.CurrentFolder = _oomFolder;
					hr = true;
				}
			}
			catch (Exception ex)
			{
				OfficeLogger.Error(ex);
			}
			return hr;
		}
		#endregion

		#region OutlookFolder Protected Methods

		/// <summary>
		/// Dispose of any resources allocated by this instance
		/// </summary>
		protected override void DoCleanup()
		{
			if (_oomFolder != null)
			{
				// The field is cleared so a second cleanup does not release the same COM object
				// again.
				OfficeApplication.ReleaseComObject(_oomFolder);
				_oomFolder = null;
			}
			return;
		}
		#endregion
	}
}
