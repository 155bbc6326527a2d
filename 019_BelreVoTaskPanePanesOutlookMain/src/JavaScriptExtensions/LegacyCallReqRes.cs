/*
 * Data shapes for named method calls. A request carries a method name and optionally one typed
 * parameter, and a response carries a status code, a message and optionally one typed value.
 * LegacyItem identifies an Outlook item by store ID and entry ID, plus a pending tracker.
 */
namespace BelreVo.TaskPane.Panes.OutlookMain.JavaScriptExtensions {
	using BelreVo.Utilities.Office.Outlook;

	public class LegacyCallArgsBase {
		public string Method { get; set; }
	}

	public class LegacyCallArgsSingle<T> : LegacyCallArgsBase {
		public T Parameter { get; set; }
	}

	public class LegacyReturnResponseBase {
		public LegacyStatusCode Status { get; set; }
		public string Msg { get; set; }
	}

	public class LegacyReturnResponseSingle<T> : LegacyReturnResponseBase {
		public T Value { get; set; }
	}

	public class LegacyItem {
		public string PendingTracker { get; set; }
		public string StoreID { get; set; }
		public string ID { get; set; }

		public LegacyItem() { }

		/// <summary>
		/// Copies the key's EntryID into ID; the parameterless constructor leaves all three
		/// properties null.
		/// </summary>
		public LegacyItem(OutlookObjKey objKey) {
			PendingTracker = objKey.PendingTracker;
			StoreID = objKey.StoreID;
			ID = objKey.EntryID;
		}
	}
}
