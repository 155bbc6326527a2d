/*
 * Provides a toolbar button that opens a context menu of quick actions built from a JSON list.
 * Each entry either runs a built-in browser action, such as print, download, refresh or find, or
 * passes its id to a handler in the page's JavaScript. SetQuickActionItems on the properties
 * object must run before the first click, because OnQuickAction throws while no menu exists. The
 * button also exposes isEnabled, SetEnabled and GetMenuEntry as script functions. Each returns its
 * value through the ref result and also calls an optional JavaScript callback found at a fixed
 * argument index.
 */
using BelreVo.Interop;
using BelreVo.Interop.Browser;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using BelreVo.Platform.Browser.JavascriptRegistration;
using BelreVo.Utilities.Atlas;
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace BelreVo.Platform.Browser.Toolbar
{
	/// <summary>
	/// Interaction logic for QuickActionButton.xaml
	/// </summary>
	public partial class QuickActionButton : System.Windows.Controls.UserControl, IToolbarComponent
	{
		private readonly BrowserWindow browser;
		/// <summary>
		/// This stays null until SetQuickActionMenu runs, and it is replaced on each later call.
		/// </summary>
		private QuickActionMenu quickActionMenu;

		public string ID { get; set; }
		public ComponentProperties Properties { get; private set; }

		public QuickActionButton(BrowserWindow browser)
		{

			InitializeComponent();
			this.browser = browser;

			Properties = new QuickActionButtonProperties(this);
		}

		protected void OnQuickAction(object sender, RoutedEventArgs e)
		{
			if (quickActionMenu == null)
			{
				Log.Error("Quick action menu cannot be null.");
				throw new System.InvalidOperationException("Quick action menu cannot be null.");
			}

			// With no browser window, the click passes the menu check but shows nothing.
			if (browser != null)
			{
				ShowModel();
			}
		}

		private void ShowModel()
		{
			var menu = quickActionMenu.CreateContextMenu();

			// The menu is anchored at the button's left margin, just below its bottom edge. With
			// Margin.Left 4, ActualHeight 20 and Margin.Bottom 2, it opens at (4, 22) with a 1x1
			// size.
			var rect = new Rect(new Point(quickActionButton.Margin.Left, quickActionButton.ActualHeight + quickActionButton.Margin.Bottom), new Size(1, 1));
			contextMenu.Arrange(rect);

			contextMenu.Show(menu);
		}

		[FunctionSupport(Name = "isEnabled")]
		private void IsEnabled_FunctionSupport(Array arguments, ref object result)
		{
			Func<bool> function = () => IsEnabled;
			// Dispatcher.Invoke reads IsEnabled on the control's UI thread, which WPF requires for
			// dependency properties.
			var enabled = Dispatcher.Invoke(function);
			result = enabled;

			// The callback is looked for at index 0, because this function takes no other
			// arguments.
			ExecuteAsyncCallback(arguments, 0, new object[] { enabled });
		}

		[FunctionSupport]
		private void SetEnabled(Array arguments, ref object result)
		{
			// Argument 0 must be a boxed bool. A string such as "true" gives null, so the call
			// returns without a change or a callback.
			bool? isEnabled = arguments.Length > 0 ? arguments.GetValue(0) as bool? : null;

			if (isEnabled == null)
			{
				return;
			}

			Action action = () => IsEnabled = isEnabled.Value;
			Dispatcher.Invoke(action);

			// The callback sits at index 1, after the flag, and is called with no values.
			ExecuteAsyncCallback(arguments, 1, new object[] { });
		}

		[FunctionSupport]
		private void GetMenuEntry(Array arguments, ref object result)
		{
			string id = arguments.Length > 0 ? arguments.GetValue(0) as string : null;

			// When the id is missing or empty, result is left unchanged and no callback runs.
			if (string.IsNullOrEmpty(id))
			{
				return;
			}

			QuickActionMenuEntry quickActionMenuEntry = quickActionMenu.GetQuickActionMenuEntry(id);

			// An unknown id yields null. The callback still runs, because it receives the array
			// [null] and that array is not itself null.
			var value = (quickActionMenuEntry == null) ? null : new FunctionSupportImpl(quickActionMenuEntry, browser);
			result = value;

			ExecuteAsyncCallback(arguments, 1, new object[] { value });
		}

		private static void ExecuteAsyncCallback(Array arguments, int indexOfCallback, object[] result)
		{
			if (arguments.Length > indexOfCallback)
			{
				// An argument at that index that is not an IJavaScriptFunction is ignored.
				var callback = arguments.GetValue(indexOfCallback) as IJavaScriptFunction;

				if (callback != null && result != null)
				{
					callback.AsyncExecute(result);
				}
			}
		}

		internal void SetQuickActionMenu(string quickActionItems)
		{
			this.quickActionMenu = new QuickActionMenu(browser, quickActionItems);
		}
	}

	class QuickActionButtonProperties : ComponentProperties
	{
		private readonly QuickActionButton quickActionButton;

		public QuickActionButtonProperties(QuickActionButton quickActionButton)
		{
			this.quickActionButton = quickActionButton;
		}

		public override void SetName(string name)
		{
			quickActionButton.Name = name;
		}

		public override void SetHorizontalAlignment(string horizontalAlignment)
		{
			ToolbarComponentUtils.SetButtonHorizontalAlignment(quickActionButton, horizontalAlignment);
		}

		public override void SetQuickActionItems(string quickActionItems)
		{
			// Empty or null JSON is rejected here, before QuickActionMenu would try to parse it.
			if (string.IsNullOrEmpty(quickActionItems))
			{
				throw new ArgumentException("QuickActionItems must be non-null and not empty");
			}

			quickActionButton.SetQuickActionMenu(quickActionItems);
		}
	}

	public class QuickActionMenu
	{
		private readonly BrowserWindow browser;

		/// <summary>
		/// CreateContextMenu walks this dictionary, so its enumeration order is the menu order.
		/// Re-adding an id overwrites the existing entry.
		/// </summary>
		private Dictionary<string, QuickActionMenuEntry> currentEntries = new Dictionary<string, QuickActionMenuEntry>();

		/// <summary>
		/// Each default has a click action and a predicate that decides whether it is shown. STOP
		/// appears only while refreshing and REFRESH only when not refreshing, so at most one of
		/// the two shows at a time. SEPARATOR has null handlers.
		/// </summary>
		private static Dictionary<string, QuickActionMenuEntry> defaultEntries = new Dictionary<string, QuickActionMenuEntry>()
		{
			{ "PRINT", new QuickActionMenuEntry("PRINT", "Print...",
					browserWindow => { browserWindow.Print(); }, browserWindow => true) },
			{ "PRINT_MULTI", new QuickActionMenuEntry("PRINT_MULTI", "Print Multiple Identifiers...",
					browserWindow => { browserWindow.PrintMultiple(); }, browserWindow => true) },
			{ "DOWNLOAD", new QuickActionMenuEntry("DOWNLOAD", "Download...",
					browserWindow => { browserWindow.Download(); }, browserWindow => true) },
			{ "DOWNLOAD_MULTI", new QuickActionMenuEntry("DOWNLOAD_MULTI", "Download Multiple Identifiers...",
					browserWindow => { browserWindow.DownloadMultiple(); }, browserWindow => true) },
			{ "DOWNLOAD_MULTI_REPORTS", new QuickActionMenuEntry("DOWNLOAD_MULTI_REPORTS", "Download Multiple Reports...",
					browserWindow => { browserWindow.DownloadMultipleReports(); }, browserWindow => true) },
			{ "STOP", new QuickActionMenuEntry("STOP", "Stop",
					browserWindow => { browserWindow.Stop(); }, browserWindow => browserWindow.IsRefreshing) },
			{ "REFRESH", new QuickActionMenuEntry("REFRESH", "Refresh",
					browserWindow => { browserWindow.Refresh(); }, browserWindow => browserWindow.IsRefreshing == false) },
			{ "SEPARATOR", new QuickActionMenuEntry("SEPARATOR", "", null, null) },
			{ "SHOW_FIND_DIALOG", new QuickActionMenuEntry("SHOW_FIND_DIALOG", "Find",
					browserWindow => { browserWindow.ShowFindDialog(); }, browserWindow => true) },
		};

		public QuickActionMenu(BrowserWindow browser, string quickActionItems)
		{
			this.browser = browser;
			InitializeQuickActionList(quickActionItems);
		}

		public ContextMenuModel.Menu CreateContextMenu()
		{
			var menu = new ContextMenuModel.Menu();
			foreach (KeyValuePair<string, QuickActionMenuEntry> entry in currentEntries)
			{
				if (!entry.Value.IsEntryVisible)
				{
					continue;
				}

				// SEPARATOR is matched by key before showButtonHandler runs, because its handlers
				// are null.
				if (entry.Key == "SEPARATOR")
				{
					menu.AddSeparator();
				}
				else if (entry.Value.showButtonHandler(browser))
				{
					// The handler is copied to a local so that each click delegate calls its own
					// entry's action.
					var onClickHandler = entry.Value.onClickHandler;
					menu.ManagedAddButton(entry.Value.Label).ManagedOnClick +=
						delegate
						{
							onClickHandler(browser);
						};
				}
			}
			return menu;
		}

		public QuickActionMenuEntry GetQuickActionMenuEntry(string id)
		{
			if (!currentEntries.ContainsKey(id))
			{
				return null;
			}

			return currentEntries[id];
		}

		private void InitializeQuickActionList(string quickActionItems)
		{
			try
			{
				// Text that is not a JSON array throws and is logged by the catch below. Entries
				// added before the failure stay in the menu.
				JArray array = JArray.Parse(quickActionItems);

				if (array == null)
				{
					Log.Error("Failed to parse quick action items");
					return;
				}

				foreach (var entry in array)
				{
					string id = (string)entry["id"];
					string type = (string)entry["type"];
					// A non-js "REFRESH/STOP" item expands into both default entries with their
					// default labels. The show predicates then pick which of the two appears.
					if (id == "REFRESH/STOP" && type != "js")
					{
						AddQuickActionMenuEntry("STOP", null, false);
						AddQuickActionMenuEntry("REFRESH", null, false);
					}
					else
					{

						string label = (string)entry["label"];
						// Items with type "js" become script entries. All other types must match a
						// default id or are dropped in AddQuickActionMenuEntry.
						AddQuickActionMenuEntry(id, label, (type == "js"));
					}
				}
			} catch (Exception e)
			{
				Log.Error("Error initializing quick action list", e);
			}
		}

		private void AddQuickActionMenuEntry(string id, string label, bool isJSEntry)
		{
			if (isJSEntry)
			{
				// Script entries are always shown, and a click forwards their id to the page.
				currentEntries[id] = new QuickActionMenuEntry(id, label,
					browser => { OnJSQuickAction(id); },
					browser => { return true; });
			}
			else if (defaultEntries.ContainsKey(id))
			{
				var entry = defaultEntries[id];
				// A null or missing label falls back to the default label, so {"id":"PRINT"} shows
				// "Print...".
				label = label ?? entry.Label;
				currentEntries[id] = new QuickActionMenuEntry(id, label, entry.onClickHandler, entry.showButtonHandler);
			}
		}

		private void OnJSQuickAction(string arg)
		{
			// JsonConvert quotes and escapes the id as a single-quoted literal. MY_ACTION gives
			// if(window.onControllerCommand){onControllerCommand('MY_ACTION');}, and the guard
			// skips pages that define no handler.
			var jsStr = "if(window.onControllerCommand){onControllerCommand(" + JsonConvert.ToString(arg, '\'') + ");}";
			browser.ExecuteJavaScript(jsStr);
		}
	}
}
