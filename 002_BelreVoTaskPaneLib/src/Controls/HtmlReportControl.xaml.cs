/*
 * Shows an HTML report inside a WPF control by hosting a browser and feeding it state, HTML and
 * JavaScript through dependency properties. Setup is deferred until a StateKey exists, then passed
 * to HtmlReportManager or started directly from a state dictionary. Property change callbacks send
 * new values to LoadString, ExecuteJavaScript, RefreshWithString or LoadNewBrowserState. Scripts
 * are held back until a page load ends with status 200, and are replayed then. The class also
 * enables or disables the browser's WinForms host as the hosting form gains or loses activation,
 * and steers focus away from and back into the browser.
 */
using System;
using System.Windows.Controls;
using System.Collections.Generic;
using BelreVo.Platform.Browser;
using System.Windows;
using BelreVo.Utilities.Atlas;
using System.Windows.Forms.Integration;
using System.Timers;
using BelreVo.Interop.BrowserMp.Ax;
using BelreVo.Platform.ApplicationInterface;

namespace BelreVo.TaskPane.Lib.Controls
{
	using BrowserWindow = BelreVo.Platform.Browser.BrowserWindow;

	public partial class HtmlReportControl : IDisposable
	{
		/// <summary>
		/// Backing value for StateKey; while it is empty, the parameterless Initialize only sets a
		/// flag and does nothing else.
		/// </summary>
		private string _stateKey;
		/// <summary>
		/// Set by Initialize when StateKey was empty; the StateKey setter clears it and retries
		/// Initialize, so at most one deferred retry happens per failed attempt.
		/// </summary>
		private bool _shouldInitOnStateKeyChange;
		public const string ReportIdKey = "SIDEBAR_HTML_REPORT_ID";
		private const string ReportJavaScript = "SIDEBAR_HTML_REPORT_JS";
		private const string ReportEndOfLoadJavaString = "SIDEBAR_HTML_REPORT_EOL_JS";
		/// <summary>
		/// Created on the first focus event, so controls that never gain focus never build a timer.
		/// </summary>
		private System.Lazy<Timer> _browserFocusTimerLazy = new System.Lazy<Timer>(InitBrowserFocusTimer);
		
		public HtmlReportControl()
		{
			InitializeComponent();
		}
		
		/// <summary>
		/// Only the first assignment after a deferred Initialize starts initialization; later
		/// assignments just store the value.
		/// </summary>
		public string StateKey
		{
			get => _stateKey;
			set
			{
				_stateKey = value;
				if (_shouldInitOnStateKeyChange)
				{
					_shouldInitOnStateKeyChange = false;
					Initialize();
				}
			}
		}
		
		public string Identifier
		{
			get => (string)GetValue(IdentifierProperty);
			set => SetValue(IdentifierProperty, value);
		}
		
		public string ArgumentList
		{
			get => (string)GetValue(ArgumentListProperty);
			set => SetValue(ArgumentListProperty, value);
		}
		
		public string RefreshScript
		{
			get => (string)GetValue(RefreshScriptProperty);
			set => SetValue(RefreshScriptProperty, value);
		}
		
		/// <summary>
		/// Assigning a non-null dictionary runs LoadNewBrowserState, which may rebuild the whole
		/// browser state or only run the report script.
		/// </summary>
		public Dictionary<string, object> HtmlReportState
		{
			get { return (Dictionary<string, object>)GetValue(HtmlReportStateProperty); }
			set { SetValue(HtmlReportStateProperty, value); }
		}

		public string HtmlPayload
		{
			get { return (string)GetValue(HtmlPayloadProperty); }
			set { SetValue(HtmlPayloadProperty, value); }
		}

		/// <summary>
		/// Reads 1 and ignores writes until a browser exists; UpdateZoom writes through here from
		/// the stored zoom setting.
		/// </summary>
		public double ZoomLevel
		{
			get
			{
				if (Browser != null)
				{
					return Browser.ZoomLevel;
				}
				return 1;
			}
			set
			{
				if (Browser != null)
				{
					Browser.ZoomLevel = value;
				}
			}
		}

		public bool IsReady => Browser != null;
		/// <summary>
		/// The setter rejects a second assignment with a logged error and keeps the first; the
		/// change callback registers the extension with the browser.
		/// </summary>
		public HtmlReportJavaScriptExtension JavaScriptExtension
		{
			get { return (HtmlReportJavaScriptExtension) GetValue(JavaScriptExtensionProperty); }
			set
			{
				if (JavaScriptExtension != null) // This can be set once
				{
					TPLogger.Error("The javascript extension can only be set once.");
					return;
				}
				SetValue(JavaScriptExtensionProperty, value);
			}
		}
		public BrowserWindow.AddressChangedHandler OnAddressChanged
		{
			get { return (BrowserWindow.AddressChangedHandler)GetValue(OnAddressChangedProperty); }
			set { SetValue(OnAddressChangedProperty,value); }
		}
		
		private Timer BrowserFocusTimer => _browserFocusTimerLazy.Value;
		
		/// <summary>
		/// Set to true only in OnPageLoadEnded for status 200; ExecuteJavaScript drops every script
		/// until then.
		/// </summary>
		private bool ReadyToExecuteScript { get; set; }
		
		/// <summary>
		/// A non-null State marks the control as initialized; both Initialize overloads return
		/// early once it is set.
		/// </summary>
		private BrowserApplicationState State { get; set; }
		
		private BrowserControl Browser { get; set; }
		
		private string EndOfPageLoadScript { get; set; }

		private BrowserWindow BrowserWindow => Browser?.BrowserWindow;
		
		private BrowserAxHost BrowserAxHost => BrowserWindow?.browser;

		/// <summary>
		/// AutoReset false makes this a one-shot 500 ms window: Enabled stays true until it elapses
		/// once, then the next focus event may act again.
		/// </summary>
		private static Timer InitBrowserFocusTimer() => new Timer(500) {AutoReset = false}; // the minimum time between two focus restorations

		/// <summary>
		/// Hooked to BrowserAxHost.FocusGained in OnLoaded; the timer guard keeps the focus swap
		/// below from re-triggering itself in a loop.
		/// </summary>
		private void OnFocusGained(object sender, EventArgs e)
		{
			try
			{
				if (Globals.HostingUserControl == null || Globals.HostingUserControl.Handle == IntPtr.Zero)
				{
					return;
				}

				//there are two ways that this can get called, the previous focused control or this gets focused.
				//if this is called when the previous control is set, we want to return focus back to the previous
				//control and vice versa from the other case, since there's no way to reliably tell which is the caller.
				//we're going to guard against this being called multiple times with the timer.

				if (BrowserFocusTimer.Enabled)
				{
					return;
				}

				BrowserFocusTimer.Start();

				// SetFocus hands focus to the hosting control and returns the window that held
				// focus before; giving focus back to it and then to the browser host runs both
				// cases described above in one fixed order.
				var focusedControl = WinApi.SetFocus(Globals.HostingUserControl.Handle);
				if (focusedControl != IntPtr.Zero)
				{
					WinApi.SetFocus(focusedControl);
				}

				BrowserAxHost?.SetFocus(true);

			}
			catch(Exception ex)
			{
				Log.Warn("Failed to refocus the browser:", ex);
			}
		}
		
		/// <summary>
		/// Deregisters from HtmlReportManager even when no browser was created, then detaches
		/// browser events and releases the browser; a second call finds Browser null and stops
		/// after deregistering.
		/// </summary>
		public void Dispose()
		{
			HtmlReportManager.DisposeReport(this);
			
			if (Browser == null)
			{
				return;
			}
			
			if (BrowserWindow != null)
			{
				BrowserWindow.AddressChanged -= OnAddressChanged;
			}
			
			Browser.LoadEnded -= OnPageLoadEnded;
			Browser.DisposeBrowser();
			Browser = null;
		}
		
		/// <summary>
		/// Parameterless form: a no-op once State exists; with no StateKey it arms the deferred
		/// retry instead of contacting the manager.
		/// </summary>
		private void Initialize()
		{
			if (State != null)
			{
				return;
			}
			if (string.IsNullOrEmpty(StateKey))
			{
				_shouldInitOnStateKeyChange = true;
				return;
			}

			HtmlReportManager.InitializeReport(this);
		}
		
		/// <summary>
		/// Writes SIZE_TO_CONTENT as true only when the state lacks it, so a value already stored
		/// is kept.
		/// </summary>
		private void ReadStateProperties()
		{
			object val;
			
			if (!State.Read("SIZE_TO_CONTENT", out val))
			{
				State.Write("SIZE_TO_CONTENT", true);
			}
		}
		
		/// <summary>
		/// Zoom is stored as decimal and converted, e.g. 1.25 becomes ZoomLevel 1.25; read or set
		/// failures are logged and leave the zoom unchanged.
		/// </summary>
		private void UpdateZoom()
		{
			try
			{
				if (State.Read("SIDEBAR_ZOOM_SETTING", out decimal zoomLevel))
				{
					ZoomLevel = (double)zoomLevel;
				}
			}
			catch(Exception ex)
			{
				TPLogger.Error(ex);
			}
		}
		
		/// <summary>
		/// Copies every entry except the two service keys and URL, then adds an empty URL: {URL:
		/// page, A: 1} becomes {A: 1, URL: ""}, so the browser is configured without navigating.
		/// </summary>
		private void LoadStateEmptyUrl(BrowserApplicationState state)
		{
			var stateNoURL = new Dictionary<string, object>();
			foreach (KeyValuePair<string, object> kvp in state)
			{
				if (kvp.Key != "SERVICE_NAME" && kvp.Key != "SERVICE_LOCATION" && kvp.Key != "URL")
				{
					stateNoURL.Add(kvp.Key, kvp.Value);
				}
			}			
			stateNoURL.Add("URL", "");
			Browser.LoadFromAppState(stateNoURL);
		}
		
		/// <summary>
		/// With an extension, the order is: configure without a URL, register the extension on the
		/// window registries, apply the full state, then navigate, so page scripts find the
		/// functions already registered. Without one, a single load applies everything.
		/// </summary>
		private void InitializeBrowserControl(BrowserApplicationState state)
		{
			if (JavaScriptExtension != null)
			{
				/* If we're not using a URL, then we need to configure the browser state without setting the hyperlink (to avoid NEUT-686)
				 * and wait until after we've set all the state (and register javascript functions) before we go to the URL */
				LoadStateEmptyUrl(state);
				LoadJavaScriptExtension();
				Browser.UpdateFromAppState(state);
				Browser.BrowserWindow.LoadInitialUrl();
				return;
			}
			Browser.LoadFromAppState(state);
		}
		
		/// <summary>
		/// First call wins: creates the browser, wires its events, applies the state and hooks
		/// lifecycle events. If the control is already loaded, the Loaded event will not fire
		/// again, so OnLoaded is called by hand.
		/// </summary>
		internal void Initialize(BrowserApplicationState state)
		{
			if (State != null)
			{
				return;
			}
			
			State = state;
			Browser = new BrowserControl();
			Browser.Loaded += OnBrowserLoaded;
			Browser.LoadEnded += OnPageLoadEnded;
			// Subscribes whichever handler OnAddressChanged holds at this moment; assigning the
			// property later does not wire the new handler.
			if (BrowserWindow != null)
			{
				BrowserWindow.AddressChanged += OnAddressChanged;
			}
			ReadStateProperties();
			InitializeBrowserControl(State);
			Globals.SidebarClosing += OnSidebarClosing;
			this.Loaded += OnLoaded;
			this.Unloaded += OnUnloaded;
			
			if (this.IsLoaded)
			{
				OnLoaded(this, null);
			}
		}
		
		/// <summary>
		/// Builds RefreshScript from the stored prefix and suffix around args, e.g. "refresh('" +
		/// "A1" + "')" gives "refresh('A1')". Setting it runs the script through
		/// OnRefreshScriptChanged; without both parts nothing changes.
		/// </summary>
		private void RefreshWithString(string args)
		{
			Initialize();

			if (State == null || string.IsNullOrEmpty(args))
			{
				return;
			}
			
			if (State.Read("SIDEBAR_REFRESH_PREFIX", out string prefix) &&
			    State.Read("SIDEBAR_REFRESH_SUFFIX", out string suffix))
			{
				RefreshScript = prefix + args + suffix;
			}
		}
		
		/// <summary>
		/// Ignored until the browser is loaded into the visual tree; OnBrowserLoaded replays
		/// HtmlPayload once that happens.
		/// </summary>
		private void LoadString(string html)
		{
			Initialize();

			if (Browser == null || !Browser.IsLoaded || string.IsNullOrEmpty(html))
			{
				return;
			}
			
			Browser.LoadString(html, "belrevo.com/excel/sidebar/htmlreport");
			UpdateZoom();
			JiggleTheBrowser(this);
		}
		
		/// <summary>
		/// Dropped before the first successful page load; OnPageLoadEnded replays RefreshScript, so
		/// the latest value is not lost.
		/// </summary>
		private void ExecuteJavaScript(string js)
		{
			Initialize();
			
			if (Browser == null || !ReadyToExecuteScript || string.IsNullOrEmpty(js))
			{
				return;
			}
			Browser.ExecuteJavaScript(js);
			UpdateZoom();
			JiggleTheBrowser(this);
		}
		
		/// <summary>
		/// Runs both from InitializeBrowserControl and from the extension change callback;
		/// whichever of browser creation and extension assignment comes second does the
		/// registration.
		/// </summary>
		private void LoadJavaScriptExtension()
		{
			if (Browser == null || JavaScriptExtension == null)
			{
				return;
			}

			var window = BrowserWindow;
			if (window == null)
			{
				return;
			}

			// The result of Read is not checked here; the value goes to the extension as its
			// current state name.
			State.Read(ReportIdKey, out string appName);
			
			JavaScriptExtension.CurrentStateName = appName;
			JavaScriptExtension.RegisterPromiseFunctionsWithRegistry(window.jsPromiseRegistry);
			JavaScriptExtension.RegisterPromiseEventsWithRegistry(window.jsPromiseRegistry);
			JavaScriptExtension.EventCallbackRegistry = window.jsEventCallbackRegistry;
		}
		
		/// <summary>
		/// EndOfPageLoadScript is replaced from every new dictionary first. With no State, the
		/// control initializes straight from the dictionary when no StateKey exists, or goes
		/// through the manager otherwise. It then either reloads the whole state or only runs the
		/// report script.
		/// </summary>
		private void LoadNewBrowserState(Dictionary<string, object> newState)
		{
			if (newState == null)
			{
				return;
			}
			
			EndOfPageLoadScript = newState.ContainsKey(ReportEndOfLoadJavaString) ? newState[ReportEndOfLoadJavaString].ToString() : null;
			
			if (State == null)
			{
				if (string.IsNullOrEmpty(StateKey))
				{
					Initialize(new BrowserApplicationState(newState));
					return;
				}
				Initialize();
			}
			
			if (Browser == null)
			{
				return;
			}
			
			if (ShouldLoadState(newState))
			{
				// Blanking the page drops the old report, and clearing RefreshScript stops the old
				// script from being replayed when the new page finishes loading; the empty value
				// makes ExecuteJavaScript return at once.
				Browser.LoadString("<html></html>", "https://belrevo.com/excel/sidebar/htmlreport");
				RefreshScript = "";
				State = new BrowserApplicationState(newState);
				ReadStateProperties();
				InitializeBrowserControl(State);
			}
			else
			{
				// ShouldLoadState returns false only when the dictionary holds this key, so the
				// indexer cannot miss here.
				RefreshScript = newState[ReportJavaScript].ToString();
			}
		}
		
		/// <summary>
		/// Returns false only for the same report id (compared case-insensitively), no
		/// SIDEBAR_LOAD_REPORT_BY_STATE of TRUE, and a report script present. Current id "Sales"
		/// with {id: "SALES", js: "x()"} only runs x(); {id: "Costs"} triggers a full reload.
		/// </summary>
		private bool ShouldLoadState(Dictionary<string, object> newState)
		{
			if (State == null)
			{
				return true;
			}
			
			if (!(State.Read(ReportIdKey, out string reportKey) && newState.ContainsKey(ReportIdKey) &&
			    newState[ReportIdKey].ToString().Equals(reportKey, StringComparison.OrdinalIgnoreCase)))
			{
				return true;
			}
			
			if (newState.ContainsKey("SIDEBAR_LOAD_REPORT_BY_STATE") && newState["SIDEBAR_LOAD_REPORT_BY_STATE"].ToString().Equals("TRUE", StringComparison.OrdinalIgnoreCase))
			{
				return true;
			}
			
			if (!newState.ContainsKey(ReportJavaScript))
			{
				return true;
			}
			
			return false;
		}

		#region Event Handlers

		/// <summary>
		/// Re-adds the browser if OnUnloaded removed it; the form and focus handlers are attached
		/// again on every Loaded, and OnUnloaded detaches them.
		/// </summary>
		private void OnLoaded(object sender, RoutedEventArgs e)
		{
			try
			{
				if (!SidebarHtmlReportContainer.Children.Contains(Browser))
				{
					SidebarHtmlReportContainer.Children.Add(Browser);
				}
				
				if (Globals.HostingForm != null)
				{
					Globals.HostingForm.Activated += OnHostingFormActivated;
					Globals.HostingForm.Deactivate += OnHostingFormDeactivated;
					this.IsVisibleChanged += OnIsVisibleChanged;
				}
				
				if( Globals.HostingUserControl != null ) // HostingUserControl && HostingForform both exist in the taskpane project, but not in the tests.
				{
					if (BrowserAxHost != null) // workaround to refocus the sidebar on a mouseup (cuz the browser eats the mouseups).
					{
						BrowserAxHost.FocusGained += OnFocusGained;
					}
				}
			}
			catch(Exception ex)
			{
				TPLogger.Error(ex);
			}
		}
		
		private void OnUnloaded(object sender, RoutedEventArgs e)
		{
			try
			{
				if (BrowserAxHost != null) // workaround to refocus the sidebar on a mouseup (cuz the browser eats the mouseups) // trying to unhook in case of multiple attaches
				{
					BrowserAxHost.FocusGained -= OnFocusGained;
				}
				if (Globals.HostingForm != null)
				{
					Globals.HostingForm.Activated -= OnHostingFormActivated;
					Globals.HostingForm.Deactivate -= OnHostingFormDeactivated;
				}
				// When this setting is on, the browser leaves the container on unload and OnLoaded
				// puts it back.
				if (Workaround.RemoveBrowserOnUnload)
				{
					SidebarHtmlReportContainer.Children.Remove(Browser);
				}
			}
			catch (Exception ex)
			{
				TPLogger.Error(ex);
			}
		}
		
		/// <summary>
		/// Unsubscribes itself so the setup below runs only for the first browser load, and defers
		/// it to Background priority on the dispatcher. It then replays HtmlPayload, RefreshScript
		/// and the arguments, preferring ArgumentList over Identifier.
		/// </summary>
		private void OnBrowserLoaded(object sender, RoutedEventArgs e)
		{
			try
			{
				Browser.Loaded -= OnBrowserLoaded;
				var d = new System.Windows.Threading.DispatcherOperationCallback(o =>
				{
					try
					{
						if (Browser.WinFormsHost is WindowsFormsHost winFormsHost)
						{
							// Unless the state enables tabbing, the WinForms host is made
							// non-focusable for WPF keyboard navigation.
							State.Read("SIDEBAR_ENABLE_TABBING", out bool enableTabbing);
							if (!enableTabbing)
							{
								winFormsHost.Focusable = false;
							}
							
							if (Workaround.DisableBrowserWhenSidebarNotActive && Globals.HostingForm !=null) // bug documented in NEUT-1873 :: the async operations on the form are on busy doing lots of body activity in excel which stalls this input event and makes it useless
							{
								// The host starts enabled only when the hosting form already holds
								// focus; activation events then keep it in sync.
								winFormsHost.IsEnabled = Globals.HostingForm.ContainsFocus;
							}
						}
						
						LoadString(HtmlPayload);
						ExecuteJavaScript(RefreshScript);
						RefreshWithString(ArgumentList ?? Identifier);
					}
					catch(Exception ex)
					{
						TPLogger.Error(ex);
					}
					
					return null;
				});
				
				this.Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Background, d, null);
			}
			catch(Exception ex)
			{
				TPLogger.Error(ex);
			}
		}
		
		/// <summary>
		/// The callback can arrive off the UI thread, so it re-enters itself synchronously through
		/// the dispatcher before touching any control state.
		/// </summary>
		private void OnPageLoadEnded(int status)
		{
			if (!this.Dispatcher.CheckAccess())
			{
				this.Dispatcher.Invoke(() =>
				{
					OnPageLoadEnded(status);
				});

				return; // Check for access takes precedence b/c we may need to invoke to get back to UI thread.
			}

			try
			{
				// On a failed load, the extension is notified but scripts stay blocked, because
				// ReadyToExecuteScript is not set.
				if (status != 200)
				{
					JavaScriptExtension?.PageLoadEnded(status);
					return;	
				}
				
				ReadyToExecuteScript = true;
				// With no scripts to replay, only the zoom is applied; otherwise ExecuteJavaScript
				// applies the zoom after each script.
				if (string.IsNullOrEmpty(RefreshScript) && string.IsNullOrEmpty(EndOfPageLoadScript))
				{
					UpdateZoom();
					JavaScriptExtension?.PageLoadEnded(status);
					return;
				}
				
				// Runs the refresh script before the end-of-load script; the extension is told the
				// load ended even if a script throws.
				var d = new System.Windows.Threading.DispatcherOperationCallback(o =>
				{
					try
					{
						if (!string.IsNullOrEmpty(RefreshScript))
						{
							ExecuteJavaScript(RefreshScript);
						}
						
						if (!string.IsNullOrEmpty(EndOfPageLoadScript))
						{
							ExecuteJavaScript(EndOfPageLoadScript);
						}
					}
					catch(Exception ex)
					{
						TPLogger.Error(ex);
					}
					JavaScriptExtension?.PageLoadEnded(status);
					return null;
				});
				
				this.Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Background, d, null);
			}
			catch(Exception ex)
			{
				TPLogger.Error(ex);
			}
		}
		
		/// <summary>
		/// This handler, OnHostingFormDeactivated and OnIsVisibleChanged enable the host only while
		/// the hosting form is active, and only when the setting is on.
		/// </summary>
		private void OnHostingFormActivated(object sender, EventArgs e)
		{
			try
			{
				if (!Workaround.DisableBrowserWhenSidebarNotActive)
				{
					return;
				}
				
				var winFormsHost = Browser.WinFormsHost as WindowsFormsHost;
				if (winFormsHost != null)
				{
					winFormsHost.IsEnabled = true;
				}
			}
			catch(Exception ex)
			{
				TPLogger.Error(ex);
			}
		}
		
		private void OnHostingFormDeactivated(object sender, EventArgs e)
		{
			try
			{
				if (!Workaround.DisableBrowserWhenSidebarNotActive)
				{
					return;
				}
				
				// A deactivation from a hidden form is ignored, leaving the host's enabled state
				// as it was.
				if (sender is System.Windows.Forms.Form form && !form.Visible)
				{
					return; // NEUT-1003,NEUT-1079.  Apparently we still get a deactivated event when the form is hidden.
				}
				
				var winFormsHost = Browser.WinFormsHost as WindowsFormsHost;
				if (winFormsHost != null)
				{
					winFormsHost.IsEnabled = false;
				}
			}
			catch(Exception ex)
			{
				TPLogger.Error(ex);
			}
		}
		
		private void OnIsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
		{
			try
			{
				if (!Workaround.DisableBrowserWhenSidebarNotActive)
				{
					return;
				}
				
				if ((bool)e.NewValue && Globals.HostingForm != null && Globals.HostingForm.ContainsFocus) // bug mentioned in nEUT-1873 - re-enable ourselves the next time we get focus :)
				{
					var winFormsHost = Browser.WinFormsHost as WindowsFormsHost;
					if (winFormsHost != null)
					{
						winFormsHost.IsEnabled = true;
					}	
				}
			}
			catch(Exception ex)
			{
				TPLogger.Error(ex);
			}
		}
		
		/// <summary>
		/// Unhooks itself before disposing, so a repeated closing event does not reach this control
		/// again.
		/// </summary>
		private void OnSidebarClosing(object sender, EventArgs e)
		{
			try
			{
				Globals.SidebarClosing -= OnSidebarClosing;
				Dispose();
			}
			catch(Exception ex)
			{
				TPLogger.Error(ex);
			}
		}

		#endregion

		/// <summary>
		/// Returns null until a browser with a WinForms host exists; otherwise returns a bitmap
		/// captured from the host window's handle.
		/// </summary>
		public System.Drawing.Image AsImage()
		{
			if (Browser == null)
			{
				return null;
			}

			var winFormsHost = Browser.WinFormsHost as WindowsFormsHost;
			if (winFormsHost == null)
			{
				return null;
			}

			System.Drawing.Bitmap image = null;
			using (WindowScreenShotCamera windowScreenShotCamera = new WindowScreenShotCamera())
			{
				image = windowScreenShotCamera.TakePicture(winFormsHost.Handle);
			}

			return image;
		}
		
		/// <summary>
		/// Dereferences BrowserWindow directly, so it needs a browser window created by
		/// initialization.
		/// </summary>
		public void UpdateScreenPosition()
		{
			BrowserWindow.OnScreenPositionChanging();
		}

		#region DependencyProperties
		
		/// <summary>
		/// Identifier and ArgumentList bind two-way by default, and a change to either goes to
		/// RefreshWithString.
		/// </summary>
		private static readonly DependencyProperty IdentifierProperty = DependencyProperty.Register("Identifier", typeof(string), typeof(HtmlReportControl),new FrameworkPropertyMetadata(null, System.Windows.FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, OnIdentifierChanged));
		private static readonly DependencyProperty ArgumentListProperty = DependencyProperty.Register("ArgumentList", typeof(string), typeof(HtmlReportControl),new FrameworkPropertyMetadata(null, System.Windows.FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, OnArgumentListChanged));
		private static readonly DependencyProperty OnAddressChangedProperty = DependencyProperty.Register("OnAddressChanged",typeof(BrowserWindow.AddressChangedHandler), typeof(HtmlReportControl),new FrameworkPropertyMetadata(null, System.Windows.FrameworkPropertyMetadataOptions.BindsTwoWayByDefault));
		/// <summary>
		/// A change runs the new script at once when the page is ready; otherwise OnPageLoadEnded
		/// replays it.
		/// </summary>
		private static readonly DependencyProperty RefreshScriptProperty = DependencyProperty.Register("RefreshScript", typeof(string), typeof(HtmlReportControl),new FrameworkPropertyMetadata(null, System.Windows.FrameworkPropertyMetadataOptions.AffectsRender, OnRefreshScriptChanged));

		private static readonly DependencyProperty HtmlReportStateProperty =
			DependencyProperty.Register("HtmlReportState", typeof(Dictionary<string, object>),
				typeof(HtmlReportControl),
				new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.AffectsRender,
					OnHtmlReportStateChanged));

		private static readonly DependencyProperty HtmlPayloadProperty =
			DependencyProperty.Register("HtmlPayload", typeof(string), typeof(HtmlReportControl),
				new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.AffectsRender,
					OnHtmlPayloadChanged));
		private static readonly DependencyProperty JavaScriptExtensionProperty = DependencyProperty.Register("JavaScriptExtension", typeof(HtmlReportJavaScriptExtension), typeof(HtmlReportControl),new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.None, OnJavaScriptExtensionChanged));
		
		/// <summary>
		/// Each change callback below ignores a null new value and logs any exception, so a failing
		/// update never reaches the code that set the property.
		/// </summary>
		private static void OnIdentifierChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
		{
			try
			{
				if (e.NewValue == null)
				{
					return;
				}
				
				if (d is HtmlReportControl reportControl)
				{
					reportControl.RefreshWithString(e.NewValue as string);
				}
			}
			catch(Exception ex)
			{
				TPLogger.Error(ex);
			}
		}
		
		private static void OnArgumentListChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
		{
			try
			{
				if (e.NewValue == null)
				{
					return;
				}
				
				if (d is HtmlReportControl reportControl)
				{
					reportControl.RefreshWithString(e.NewValue as string);
				}
			}
			catch(Exception ex)
			{
				TPLogger.Error(ex);
			}
		}

		private static void OnRefreshScriptChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
		{
			try
			{
				if (e.NewValue == null)
				{
					return;
				}
				
				if (d is HtmlReportControl reportControl)
				{
					reportControl.ExecuteJavaScript(e.NewValue as string);
				}
			}
			catch(Exception ex)
			{
				TPLogger.Error(ex);
			}
		}
		
		private static void OnHtmlReportStateChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
		{
			try
			{
				if (e.NewValue == null)
				{
					return;
				}
				
				if (d is HtmlReportControl reportControl)
				{
					reportControl.LoadNewBrowserState(e.NewValue as Dictionary<string, object>);
				}
			}
			catch(Exception ex)
			{
				TPLogger.Error(ex);
			}
		}

		private static void OnHtmlPayloadChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
		{
			try
			{
				if (e.NewValue == null)
				{
					return;
				}

				if (d is HtmlReportControl reportControl)
				{
					reportControl.LoadString(e.NewValue as string);
				}
			}
			catch (Exception ex)
			{
				TPLogger.Error(ex);
			}
		}
		
		private static void OnJavaScriptExtensionChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
		{
			try
			{
				if (e.NewValue == null)
				{
					return;
				}
				
				if (d is HtmlReportControl reportControl)
				{
					reportControl.LoadJavaScriptExtension();
				}
			}
			catch(Exception ex)
			{
				TPLogger.Error(ex);
			}
		}
		
		#endregion // DependencyProperties
		
		/// <summary>
		/// Workaround for a problem in branding sites where style elements in the head
		/// aren't highlighted correctly. Jiggling it temporarily seems to nudge it
		/// into showing correctly.
		/// </summary>
		private void JiggleTheBrowser(HtmlReportControl reportControl)
		{
			// Shrinks the control to height 1, lets the dispatcher process pending work, then
			// restores the height. isReset is set before the shrink, so the finally block restores
			// the height even if the shrink itself throws. An automatic NaN height is restored as
			// NaN.
			State.Read("SIDEBAR_DISABLE_JIGGLE", out bool disableJiggle);
			if (disableJiggle)
			{
				return;
			}
			double height = double.NaN;
			bool isReset = false;
			try
			{
				height = reportControl.Height;
				isReset = true;
				reportControl.Height = 1;
				
				HtmlReportControl.DoEvents();
			}
			catch (Exception ex)
			{
				TPLogger.Error(ex);
			}
			finally
			{
				if (isReset)
				{
					reportControl.Height = height;
				}
			}
		}
		
		/// <summary>
		/// If you don't do this, and the user drags the sidebar big, and then the browser's contents are small,
		/// you'll see a flash of white.
		/// </summary>
		private static void DoEvents()
		{
			try
			{
				// The background-priority callback ends the nested frame, so PushFrame returns
				// only after queued work of higher priority, such as layout and rendering, has
				// been processed.
				var frame = new System.Windows.Threading.DispatcherFrame(true);
				System.Windows.Threading.Dispatcher.CurrentDispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Background, new System.Threading.SendOrPostCallback(
					delegate (object arg)
				{
					var f = arg as System.Windows.Threading.DispatcherFrame;
					if (f != null)
					{
						f.Continue = false;
					}
				}), frame);
				TryPushFrame(frame);
			}
			catch(Exception ex)
			{
				TPLogger.Error(ex);
			}
		}
		
		/// <summary>
		/// Any exception from PushFrame is discarded, and DoEvents then returns without pumping.
		/// </summary>
		[System.Diagnostics.DebuggerStepThrough]
		private static void TryPushFrame(System.Windows.Threading.DispatcherFrame frame)
		{
			try
			{
				System.Windows.Threading.Dispatcher.PushFrame(frame);
			}
			catch
			{
			}
		}
		
		/// <summary>
		/// Common workarounds applied to the browser control when used to present reports.
		/// Moved here as part of NEUT-5843.
		/// </summary>
		private static class Workaround
		{
			/// <summary>
			/// Both switches default to true and are read from the general registry store through
			/// BoolSetting.
			/// </summary>
			private static readonly BoolSetting _disableBrowserWhenSidebarNotActive = new BoolSetting("DisableBrowserWhenSidebarNotActive", true, SettingStoreType.GeneralRegistryStore);
			private static readonly BoolSetting _removeBrowserOnUnload = new BoolSetting("RemoveBrowserOnUnload", true, SettingStoreType.GeneralRegistryStore);

			public static bool DisableBrowserWhenSidebarNotActive => _disableBrowserWhenSidebarNotActive.Value;

			public static bool RemoveBrowserOnUnload => _removeBrowserOnUnload.Value;
		}
	}
}
