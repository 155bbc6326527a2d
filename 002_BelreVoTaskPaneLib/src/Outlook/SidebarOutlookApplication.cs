/*
 * Tracks sidebar state on top of the Outlook application wrapper and turns window handles into
 * Outlook COM objects, releasing each one in a finally block. AdviseInspector registers each
 * appointment inspector once, keyed by window handle, and may hook a principal action button to
 * it. The appointment's close handler later removes that entry, and FetchKeyFromInterfaceLookup
 * reads the same registry back. Appointment snapshots arrive as serialized events and are stored
 * per inspector handle. TakeContextSnapshot numbers each snapshot, keeps only the newest one by
 * number plus a per-object entry for "ShowAndAction", and then raises ContextSnapshotTakenHandler.
 */
using BelreVo.Chronos.Services.Monitoring;

using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.Outlook;

using Microsoft.Office.Interop.Outlook;
using Microsoft.Office.Interop.Word;

using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Drawing;
using System.Drawing.Imaging;
using System.Linq;
using System.Runtime.InteropServices;

using Exception = System.Exception;
using Selection = Microsoft.Office.Interop.Word.Selection;


namespace BelreVo.TaskPane.Lib.Outlook
{
	public partial class SidebarOutlookApplication : OutlookApplication
	{
		/// <summary>
		/// Next number to hand out; it starts at 1, so GetLastContextSnapshotSeqNo returns 0 before
		/// any snapshot is taken.
		/// </summary>
		private int _contextSnapshotSeqNo;
		private Dictionary<int, SidebarOutlookContextSnapshot> _contextSnapshots;
		/// <summary>
		/// Entries stay until RemoveContextSnapshotShowAndAction removes them, and
		/// TakeContextSnapshot is the only place that adds them.
		/// </summary>
		private Dictionary<OutlookObjKey, SidebarOutlookContextSnapshot> _contextSnapshotsShowAndAction;
		private Dictionary<IntPtr, SidebarInspector> _inspectors;
		private Dictionary<IntPtr, OutlookAppointmentSnapshot> _appointmentSnapshots;
		private int _versionNumber;

		#region Ctor
		public SidebarOutlookApplication(Microsoft.Office.Interop.Outlook.Application app) : base(app)
		{
			_contextSnapshotSeqNo = 1;
			_contextSnapshots = new Dictionary<int, SidebarOutlookContextSnapshot>();
			_contextSnapshotsShowAndAction = new Dictionary<OutlookObjKey, SidebarOutlookContextSnapshot>();
			_inspectors = new Dictionary<IntPtr, SidebarInspector>();
			_appointmentSnapshots = new Dictionary<IntPtr, OutlookAppointmentSnapshot>();
			try
			{
				// The major version is the first two characters, so "16.0.x" gives 16. A string
				// shorter than two characters makes Substring throw, and a non-numeric prefix
				// fails TryParse; either way the field stays 0.
				Int32.TryParse(app.Version.Substring(0, 2), out _versionNumber);
			}
			catch (Exception ex)
			{
				TPLogger.Error("Unable to fetch version number: " + ex);
			}
		}
		#endregion Ctor  

		#region CurrentUser
		public OutlookEntity CurrentUser
		{
			get
			{
				// Null means either that no Outlook instance is attached or, below, that the
				// lookup threw.
				if (OutlookApp == null) return null;
				OutlookEntity outlookUser = null;
				try
				{
					Microsoft.Office.Interop.Outlook.Recipient currentUser = OutlookApp.Session.CurrentUser;
					outlookUser = OutlookModelTypeFactory.CreateOutlookEntity(currentUser, false);
					// The Recipient is released once the entity has been built from it, so the
					// entity must not rely on it afterwards.
					Marshal.ReleaseComObject(currentUser);
				}
				catch (Exception ex)
				{
					TPLogger.Error("Fetch current user failed with " + ex);
				}
				return outlookUser;
			}
		}
		#endregion CurrentUser  

		#region AdviseInspector
		public void AdviseInspector(OutlookWindowRef windowRef)
		{
			// Runs at most once per inspector handle; later calls return early until the close
			// handler removes the entry.
			if (windowRef == null || windowRef.Type != OutlookHandleType.Inspector) return;
			if (_inspectors.ContainsKey(windowRef.Handle)) return;
			var key = FetchCurrentObjKey(windowRef);
			if (key == null) return;
			var outlookObj = FetchObject(key);
			// Objects that are not appointments are disposed here, while a kept appointment is
			// disposed only by its close handler below.
			if (outlookObj == null) return;
			OutlookAppointment appointment = null;
			if (outlookObj.Type == OutlookObjType.Appointment) appointment = outlookObj as OutlookAppointment;
			if (appointment == null)
			{
				outlookObj.Dispose();
				return;
			}
			// hook to principal action button
			var buttonWindowRef = OutlookWindowDetector.GetInspectorPrincipalActionButton(windowRef.Handle);
			PrincipalActionButton actionButton = null;
			if (buttonWindowRef != null)
			{
				// Both lambdas look the inspector up again by handle when they run, so they stop
				// acting once the close handler has removed the entry.
				var isEnabled = new Func<bool>(() =>
				{
					if (!_inspectors.ContainsKey(windowRef.Handle)) return false;
					var inspectorData = _inspectors[windowRef.Handle];
					var cachedAppointment = FetchCachedObject(inspectorData.Selection) as OutlookAppointment;
					if (cachedAppointment == null || !cachedAppointment.IsMeeting) return false;
					if (!cachedAppointment.IsEditable) return false;
					// An editable meeting enables the button only if it hooked the event that
					// matches its state: MeetingCancelled for a cancelled meeting, otherwise
					// MeetingForwarded.
					return !cachedAppointment.IsCancelled ? cachedAppointment.HookedEvents.HasFlag(OutlookAppointmentEventType.MeetingForwarded) : cachedAppointment.HookedEvents.HasFlag(OutlookAppointmentEventType.MeetingCancelled);
				});
				actionButton = new PrincipalActionButton(buttonWindowRef.Handle, isEnabled, _versionNumber);
				actionButton.Pressed += delegate
				{
					if (!_inspectors.ContainsKey(windowRef.Handle)) return;
					var inspectorData = _inspectors[windowRef.Handle];
					var cachedAppointment = FetchCachedObject(inspectorData.Selection) as OutlookAppointment;
					if (cachedAppointment == null || !cachedAppointment.IsMeeting) return;
					// Focus moves to the button window before the event is reported.
					WinApi.SetFocus(buttonWindowRef.Handle);
					if (cachedAppointment.IsCancelled)
					{
						cachedAppointment.ReportEvent(OutlookAppointmentEventType.MeetingCancelled, true);
					}
					else
					{
						cachedAppointment.ReportEvent(OutlookAppointmentEventType.MeetingForwarded, true);
					}
				};
			}
			_inspectors.Add(windowRef.Handle, new SidebarInspector
			{
				ActionButton = actionButton,
				Selection = appointment.Key
			});
			// This handler is the one place that disposes the action button, drops the registry
			// entry and disposes the appointment.
			appointment.UncaughtCloseEventHandler += delegate
			{
				if (_inspectors.ContainsKey(windowRef.Handle))
				{
					var inspectorData = _inspectors[windowRef.Handle];
					if (inspectorData.ActionButton != null) inspectorData.ActionButton.Dispose();
					_inspectors.Remove(windowRef.Handle);
				}
				appointment.Dispose();
			};
		}
		#endregion AdviseInspector  

		#region FetchKeyFromInterfaceLookup
		protected override OutlookObjKey FetchKeyFromInterfaceLookup(OutlookWindowRef windowRef)
		{
			// Returns the key stored by AdviseInspector for a registered inspector, and null for
			// any other window.
			if (windowRef.Type != OutlookHandleType.Inspector || !_inspectors.ContainsKey(windowRef.Handle)) return null;
			var inspectorData = _inspectors[windowRef.Handle];
			return inspectorData.Selection;
		}
		#endregion FetchKeyFromInterfaceLookup  

		#region FetchCurrentObjContainerKey
		public OutlookObjKey FetchCurrentObjContainerKey(OutlookWindowRef windowRef)
		{
			if (OutlookApp == null || windowRef == null) return null;
			// Only explorer windows have a container, and its key is made from the explorer's
			// current folder.
			if (windowRef.Type != OutlookHandleType.Explorer) return null;
			OutlookObjKey key = null;
			Microsoft.Office.Interop.Outlook.Explorer explorer = null;
			MAPIFolder folder = null;
			try
			{
				explorer = GetExplorerFromWindowHandle(windowRef.Handle);
				if (explorer != null)
				{
					folder = explorer.CurrentFolder;
					if (folder != null)
					{
						key = OutlookModelTypeFactory.MakeFolderKey(folder);
					}
				}
			}
			catch (Exception ex)
			{
				TPLogger.Error(ex);
			}
			finally
			{
				// COM objects are released in reverse order of acquisition, even when the lookup
				// threw.
				if (folder != null) Marshal.ReleaseComObject(folder);
				if (explorer != null) Marshal.ReleaseComObject(explorer);
			}
			return key;
		}

		private static bool IsInspectorInCompositionMode(Microsoft.Office.Interop.Outlook.Inspector inspector)
		{
			if (inspector == null) return false;
			var inCompositionMode = false;
			// CurrentItem is read outside the try, so an exception from it reaches the caller; the
			// public overload catches and logs it.
			dynamic inspectorItem = inspector.CurrentItem;
			try
			{
				if (inspectorItem != null)
				{
					OlObjectClass itemClass = (OlObjectClass)inspectorItem.Class;
					// An item of appointment class counts as being composed whenever it casts to
					// AppointmentItem, while a mail counts only while unsent. Any other class
					// yields false.
					if (itemClass == OlObjectClass.olAppointment)
					{
						if (inspectorItem is AppointmentItem)
						{
							inCompositionMode = true;
						}
					}
					else if (itemClass == OlObjectClass.olMail)
					{
						var mailItem = inspectorItem as MailItem;
						if (mailItem != null && !mailItem.Sent)
						{
							inCompositionMode = true;
						}
					}
				}
			}
			catch (Exception ex)
			{
				TPLogger.Info(ex);
			}
			finally
			{
				if (inspectorItem != null) Marshal.ReleaseComObject(inspectorItem);
			}
			return inCompositionMode;
		}

		/// <summary>
		/// Resolves the inspector for a window handle, returns false on any failure, and releases
		/// the inspector afterwards.
		/// </summary>
		public bool IsInspectorInCompositionMode(IntPtr handle)
		{
			Microsoft.Office.Interop.Outlook.Inspector inspector = null;
			bool inCompositionMode = false;
			try
			{
				inspector = GetInspectorFromWindowHandle(handle);
				inCompositionMode = IsInspectorInCompositionMode(inspector);
			}
			catch (Exception ex)
			{
				TPLogger.Info(ex);
			}
			finally
			{
				if (inspector != null) Marshal.ReleaseComObject(inspector);
			}

			return inCompositionMode;
		}

		#endregion FetchCurrentObjContainerKey  

		#region SwitchExplorerToCalendarModule
		public void SwitchExplorerToCalendarModule(OutlookWindowRef windowRef)
		{
			Microsoft.Office.Interop.Outlook.Explorer explorer = null;
			NavigationModule calendarNavigationModule = null;
			try
			{
				// A null windowRef throws here, inside the try, and is logged like any other
				// failure.
				explorer = GetExplorerFromWindowHandle(windowRef.Handle);
				if (explorer == null) return;
				calendarNavigationModule = explorer.NavigationPane.Modules.GetNavigationModule(OlNavigationModuleType.olModuleCalendar);
				if (calendarNavigationModule != null)
				{
					// Assigning CurrentModule is what switches the explorer's view; if the
					// calendar module is missing, the view stays as it was.
					explorer.NavigationPane.CurrentModule = calendarNavigationModule;
				}
			}
			catch (Exception ex)
			{
				TPLogger.Error(ex);
			}
			finally
			{
				if (calendarNavigationModule != null) Marshal.ReleaseComObject(calendarNavigationModule);
				if (explorer != null) Marshal.ReleaseComObject(explorer);
			}
		}
		#endregion SwitchExplorerToCalendarModule  

		#region EmbedImageWithinEmail

		public bool EmbedImageWithinEmail(Image image, IntPtr handle)
		{
			bool isEmbedSuccess = false;
			Microsoft.Office.Interop.Outlook.Inspector inspector = null;
			MailItem mailItem = null;
			Document wordDoc = null;
			Microsoft.Office.Interop.Word.Application wordApp = null;
			Microsoft.Office.Interop.Word.Selection wordSelection = null;
			Microsoft.Office.Interop.Word.Range wordRange = null;
			InlineShapes inlineShapes = null;
			string path = null;
			try
			{
				// The image goes through a temporary PNG because AddPicture takes a file path, and
				// the finally block deletes the file.
				path = Exporting.GetTemporaryFilePath("EmbedImageTemp", "png");
				image.Save(path, ImageFormat.Png);
				// MailPopup is the default and becomes MailInline only when the given handle is an
				// inspector composing an item.
				var mode = Exporting.Mode.MailPopup;
				if (handle != IntPtr.Zero)
				{
					inspector = GetInspectorFromWindowHandle(handle);
					if (inspector != null)
					{
						if (IsInspectorInCompositionMode(inspector))
						{
							mode = Exporting.Mode.MailInline;
						}
						else
						{
							// An inspector that is not composing is released and set to null, so a
							// new mail is created instead.
							Marshal.ReleaseComObject(inspector);
							inspector = null;
						}
					}
				}
				if (inspector == null)
				{
					var newEmailItem = OutlookApp.CreateItem(OlItemType.olMailItem);
					mailItem = newEmailItem as MailItem;
					if (mailItem != null)
					{
						// The new mail is displayed first, and its inspector is then used to reach
						// the Word editor.
						mailItem.Display(Type.Missing);
						inspector = mailItem.GetInspector;
					}
				}
				if (inspector != null)
				{
					// Only a Word-based editor exposes a Word Document, so without one the call
					// logs a warning and returns false.
					if (inspector.IsWordMail() && inspector.EditorType == OlEditorType.olEditorWord)
					{
						wordDoc = inspector.WordEditor;
					}

					if (wordDoc == null)
					{
						TPLogger.Warn("Failed to get word editor and insert image to mail.");
					}
				}
				if (wordDoc != null)
				{
					if (mode.Equals(Exporting.Mode.MailInline))
					{
						wordApp = wordDoc.Application;
						wordSelection = wordApp.Selection;
						inlineShapes = wordSelection.InlineShapes;
						// Inline mode inserts at the current Word selection, that is, wherever the
						// user's cursor is in the mail being composed.
						inlineShapes.AddPicture(path, false, true, Type.Missing);
						isEmbedSuccess = true;
					}
					else if (mode.Equals(Exporting.Mode.MailPopup))
					{
						// In a new mail, Range(0, 0) places the picture at the very start of the
						// body.
						wordRange = wordDoc.Range(0, 0);
						inlineShapes = wordRange.InlineShapes;
						inlineShapes.AddPicture(path, false, true, Type.Missing);
						isEmbedSuccess = true;
					}
				}
			}
			catch (Exception ex)
			{
				TPLogger.Error("Failed to insert embedded image:", ex);
			}
			finally
			{
				if (inlineShapes != null) Marshal.ReleaseComObject(inlineShapes);
				if (wordSelection != null) Marshal.ReleaseComObject(wordSelection);
				if (wordApp != null) Marshal.ReleaseComObject(wordApp);
				if (wordRange != null) Marshal.ReleaseComObject(wordRange);
				if (wordDoc != null) Marshal.ReleaseComObject(wordDoc);
				if (inspector != null) Marshal.ReleaseComObject(inspector);
				if (mailItem != null) Marshal.ReleaseComObject(mailItem);
				// The temp file is removed only after every COM reference has been released.
				if (path != null) Exporting.DeleteTempFile(path);
			}
			return isEmbedSuccess;
		}
		#endregion EmbedImageWithinEmail  

		#region OnAppointmentSnapshotEvent
		private void InvalidateAppointmentSnapshot(OutlookWindowRef windowRef)
		{
			if (!_appointmentSnapshots.ContainsKey(windowRef.Handle)) return;
			_appointmentSnapshots.Remove(windowRef.Handle);
		}

		private void AddAppointmentSnapshot(OutlookWindowRef windowRef, string appointmentSnapshotSerial)
		{
			if (String.IsNullOrEmpty(appointmentSnapshotSerial)) return;
			try
			{
				var snapshot = OutlookAppointmentSnapshot.FromJson(appointmentSnapshotSerial);
				// Dictionary.Add throws if this handle already has a snapshot; the exception is
				// logged and the stored snapshot is kept until an Invalidate event removes it.
				_appointmentSnapshots.Add(windowRef.Handle, snapshot);
			}
			catch (Exception ex)
			{
				TPLogger.Error($"Failed to add appointment snapshot: {ex}");
			}
		}

		public void OnAppointmentSnapshotEvent(string eventParams)
		{
			// Only Invalidate and Take actions are handled, and any other action is ignored.
			var evt = AppointmentSnapshotEventParam.DeSerialize<AppointmentSnapshotEventParam>(eventParams);
			if (evt.Action == AppointmentSnapshotAction.Invalidate)
			{
				InvalidateAppointmentSnapshot(evt.WindowRef);
				return;
			}
			if (evt.Action == AppointmentSnapshotAction.Take)
			{
				AddAppointmentSnapshot(evt.WindowRef, evt.AppointmentSnapshot);
			}
		}

		/// <summary>
		/// Returns null when no snapshot has been taken for the handle, or after one has been
		/// invalidated.
		/// </summary>
		public OutlookAppointmentSnapshot AppointmentSnapshot(IntPtr inspectorHandle)
		{
			if (!_appointmentSnapshots.ContainsKey(inspectorHandle)) return null;
			return _appointmentSnapshots[inspectorHandle];
		}
		#endregion OnAppointmentSnapshotEvent  

		#region TakeContextSnapshot
		private void OnContextSnapshotTaken(EventArgs args)
		{
			ContextSnapshotTakenHandler?.Invoke(this, args);
		}

		public void TakeContextSnapshot(string actionId, string actionSubId = null)
		{
			// The counter advances before the early return, so a skipped snapshot still uses up a
			// number that the map never holds.
			int seqNo = _contextSnapshotSeqNo++;
			var windowRef = OutlookWindowDetector.GetActiveWindow(WantedComponent.Explorer, WantedSubComponent.ExplorerContentPanel);
			if (windowRef == null) return;
			var key = FetchCurrentObjKey(windowRef);
			SidebarOutlookContextSnapshot contextData;
			if (actionSubId == null)
			{
				contextData = new SidebarOutlookContextSnapshot(key, windowRef, actionId, null, null);
			}
			else
			{
				// For "open?id=5", pos is 4 and subActionId is "open". A '?' at index 0 or no '?'
				// at all leaves queryParams null, so the whole string is stored as the sub id.
				var pos = actionSubId.IndexOf('?');
				NameValueCollection queryParams = null;
				string subActionId = "";
				if (pos > 0)
				{
					subActionId = actionSubId.Substring(0, pos);
					var query = actionSubId.Substring(pos + 1, actionSubId.Length - (pos + 1));
					// A query wrapped in braces, such as "edit?{\"a\":1}", is stored whole under
					// jsonParam instead of being split into pairs.
					if (query.StartsWith("{") && query.EndsWith("}"))
					{
						queryParams = new NameValueCollection(1)
						{
							{
								SidebarOutlookContextSnapshot.jsonParam, query
							}
						};
					}
					else
					{
						// In the pair form the whole actionSubId, prefix included, is passed to
						// ParseQueryString.
						queryParams = HttpUtilities.ParseQueryString(actionSubId);
					}
				}
				contextData = queryParams != null ? new SidebarOutlookContextSnapshot(key, windowRef, actionId, subActionId, queryParams) : new SidebarOutlookContextSnapshot(key, windowRef, actionId, actionSubId, null);
			}
			// Clearing first means the map holds at most one snapshot, the one just taken.
			_contextSnapshots.Clear();
			_contextSnapshots.Add(seqNo, contextData);
			// ShowAndAction snapshots are also kept by object key, but only when a current object
			// exists. Add throws if that key already has an entry.
			if (key != null && String.CompareOrdinal(actionId, "ShowAndAction") == 0)
			{
				_contextSnapshotsShowAndAction.Add(key, contextData);
			}
			OnContextSnapshotTaken(EventArgs.Empty);
		}

		public int GetLastContextSnapshotSeqNo()
		{
			return _contextSnapshotSeqNo - 1;
		}

		public SidebarOutlookContextSnapshot FetchContextSnapshot(int seqNo)
		{
			// The indexer throws KeyNotFoundException for any number except the one snapshot still
			// stored.
			return _contextSnapshots[seqNo];
		}

		public SidebarOutlookContextSnapshot FetchLastContextSnapshot()
		{
			// This throws if no snapshot has been stored yet, or if the last call returned before
			// storing one.
			return FetchContextSnapshot(GetLastContextSnapshotSeqNo());
		}

		public SidebarOutlookContextSnapshot FetchContextSnapshotShowAndAction(OutlookObjKey objKey)
		{
			return _contextSnapshotsShowAndAction[objKey];
		}

		public bool HasContextSnapshotShowAndAction(OutlookObjKey objKey)
		{
			return _contextSnapshotsShowAndAction.ContainsKey(objKey);
		}

		public bool RemoveContextSnapshotShowAndAction(OutlookObjKey objKey)
		{
			return _contextSnapshotsShowAndAction.Remove(objKey);
		}

		#endregion TakeContextSnapshot  

		#region Events
		public event EventHandler<EventArgs> ContextSnapshotTakenHandler;
		#endregion Events  
	}
}
