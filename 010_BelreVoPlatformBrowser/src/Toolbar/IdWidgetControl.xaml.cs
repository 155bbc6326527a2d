/*
 * Hosts the identifier-entry widget on a toolbar and keeps it in step with a shared active-symbols
 * observable in both directions. Identifiers typed into the widget go to the observable, tagged
 * with the IdWidget source. Changes coming back from the observable are pushed into the widget
 * unless the widget itself was their source, which stops an echo loop. The widget's methods are
 * also exposed to JavaScript: each method the adapter reports is registered as a promise function
 * that dispatches by name through reflection. The constructor order matters because the event
 * hooks and the adapter all work through Widget, which exists only after InitializeComponent.
 */
using BelreVo.Platform.Browser.JavascriptRegistration;
using BelreVo.Utilities.Atlas;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Windows;
using System.Windows.Controls;
using SyneTia;

namespace BelreVo.Platform.Browser.Toolbar
{
	/// <summary>
	/// Interaction logic for IdWidgetControl.xaml
	/// </summary>
	public partial class IdWidgetControl : UserControl, IToolbarComponent, ActiveSymbolsObserver
	{
		/// <summary>
		/// Every registered widget function lives under the toolbar promises namespace with an
		/// ".IdWidget" suffix.
		/// </summary>
		protected static readonly string IDWidgetJSPromisesNamespace = JSNamespace.PromisesToolbar + ".IdWidget";
		private readonly ActiveSymbolsObservable activeSymbolsObservable;
		private readonly IdWidgetAdapter widgetAdapter;

		internal string LocalExchange { set => Widget.SetLocalExchange(value); }

		/// <summary>
		/// IdWidget constructor
		/// </summary>
		public IdWidgetControl()
			: this(null, null) { }

		/// <summary>
		/// IdWidget constructor to parse specifid idwidget properties
		/// </summary>
		/// <param name="activeSymbolsObservable"></param>
		/// <param name="localExchange"></param>
		public IdWidgetControl(ActiveSymbolsObservable activeSymbolsObservable, string localExchange)
		{
			// A null observable, as the parameterless constructor passes, is replaced by a
			// NullSymbolsObservable, so the handlers below can call it without null checks.
			this.activeSymbolsObservable = (activeSymbolsObservable != null) ? activeSymbolsObservable : new NullSymbolsObservable();

			InitializeComponent();

			InitializeIDWidget(localExchange);
			this.Widget.IdentifierChanged += OnWidgetSymbolsChanged;
			this.Widget.ClearedWidget += OnWidgetSymbolsCleared;
			// Registration comes after the widget events are hooked, so updates flow both ways
			// from the first notification.
			this.activeSymbolsObservable.AddSymbolObserver(this);

			this.Properties = new IdWidgetControlProperties(this);

			// The adapter reflects over Widget and backs both RegisterPromiseFunctionsWithRegistry
			// and JSExecuteWidgetFunction.
			this.widgetAdapter = new IdWidgetAdapter(this.Widget);
		}

		public string ID { get; set; }

		public ComponentProperties Properties { get; private set; }

		public void OnSymbolsChanged(ActiveSymbols activeSymbols)
		{
			// Symbols set by OnWidgetSymbolsChanged or OnWidgetSymbolsCleared come back here
			// tagged IdWidget, and re-adding them to the widget would feed the loop.
			if (activeSymbols.Source == SymbolSource.IdWidget)
			{
				// IdWidget originated the symbol change - do not try to update the widget
				return;
			}
			Widget.AddIdentsArray(activeSymbols.Tickers);
		}

		public void FocusWidget()
		{
			Widget.SetFocus(true);
		}

		private void InitializeIDWidget(string localExchange)
		{
			LocalExchange = localExchange;
		}

		private void OnWidgetSymbolsCleared(object sender, EventArgs e)
		{
			// Clearing publishes an empty list under the IdWidget source, so the notification that
			// comes back is ignored by OnSymbolsChanged.
			activeSymbolsObservable.SetSymbols(new List<string>(), SymbolSource.IdWidget);
		}

		private void OnWidgetSymbolsChanged(object sender, _DLorraNexEvents_IdentifierChangedEvent e)
		{
			// Null entries are dropped, so ["IBM", null, "MSFT"] becomes ["IBM", "MSFT"].
			List<string> activeSymbols = e.identifiers.Where(ident => ident != null).ToList();
			activeSymbolsObservable.SetSymbols(activeSymbols, SymbolSource.IdWidget);
		}
		public SyneTia.IDWidgetWPFControl Widget { get { return widget; } }

		// Javascript Interface

		private void JSExecuteWidgetFunction(string methodName, Array jsArgs, ref object result)
		{
			// A null jsArgs is allowed and reaches InvokeMethod as null. Any other array type,
			// such as int[], is logged and result is left unchanged.
			var arguments = jsArgs as object[];
			if (jsArgs != null && arguments == null)
			{
				Log.Error("Unknown type: jsArgs must be an array or null.");
				return;
			}

			// Failures in method lookup or invocation are logged rather than rethrown, so the
			// JavaScript caller gets whatever result held before.
			try
			{
				MethodInfo method = widgetAdapter.GetMethod(methodName);
				result = widgetAdapter.InvokeMethod(method, arguments);
			}
			catch (Exception e)
			{
				Log.Error("Error invoking IdWidget method: " + methodName, e);
			}
		}

		public void RegisterPromiseFunctionsWithRegistry(PromiseFunctionRegistry registry)
		{
			if (registry == null)
			{
				return;
			}

			foreach (MethodInfo methodInfo in widgetAdapter.GetMethods())
			{
				// Copying the name into a loop-local gives each lambda its own method name to
				// dispatch on.
				var name = methodInfo.Name;
				registry.RegisterFunction(name, IDWidgetJSPromisesNamespace, (Array arguments, ref object result) => JSExecuteWidgetFunction(name, arguments, ref result));
			}
		}
	}

	class IdWidgetControlProperties : ComponentProperties
	{
		private readonly IdWidgetControl idWidgetControl;
		/// <summary>
		/// A shared empty array is used when null widget args are supplied.
		/// </summary>
		private static readonly string[] EMPTY_STRING_ARRAY = new string[] { };

		public IdWidgetControlProperties(IdWidgetControl idWidgetControl)
		{
			this.idWidgetControl = idWidgetControl;
		}

		public override void SetName(string name)
		{
			idWidgetControl.Name = name;
		}

		public override void SetHorizontalAlignment(string horizontalAlignment)
		{
			// The alignment arrives as text and is applied by property name through
			// ToolbarComponentUtils.
			ToolbarComponentUtils.SetPropertyValue(idWidgetControl, "HorizontalAlignment", horizontalAlignment);
		}

		public override void SetWidth(double width)
		{
			idWidgetControl.Width = width;
		}

		public override void SetWidgetArgs(string[] widgetArgs)
		{
			idWidgetControl.Widget.SetArgs(widgetArgs ?? EMPTY_STRING_ARRAY);
		}
	}
}
