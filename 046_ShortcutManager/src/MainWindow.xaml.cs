using AllDisplaysDialog;
using BelreVo.Interop.AtlasLogging;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Windows.Input;
using System.Xml;
using LoggerObject = BelreVo.Interop.AtlasLogging.AtlasLoggerClass;

namespace ShortcutManager
{
	public class ShortcutComponent : LaunchableShortcut
	{
		private const bool DEFAULT_ISPOPUP = false;

		/// <summary>
		/// Component's ComponentID
		/// </summary>
		public string ComponentName { get; set; }
		/// <summary>
		/// Lua Position as a string, for example "XYDt". Read WinMgr Lua code to decode the string.
		/// </summary>
		public string PositionLua { get; set; }
		/// <summary>
		/// Arguments <Args> to the component.
		/// </summary>
		public XmlNode Args { get; set; }
		/// <summary>
		/// List of extra files to be included imported.
		/// </summary>
		public XmlNode ExtraFiles { get; set; }
		/// <summary>
		/// Weather a new component instantiation should be created if an instance already exists or not.
		/// </summary>
		public bool LaunchNewInstance { get; set; }

		/// <summary>
		/// This hides the base's CanLaunchOutside rather than overriding it, so through a
		/// ShortcutItem reference it still reads false.
		/// </summary>
		public bool CanLaunchOutside { get { return true; } }

		public bool LaunchOutsideBelrevo { get; set; }

		#region Ctor.
		public ShortcutComponent(ComponentNode node)
			: base(node)
		{
			ComponentName = node.ComponentID;
			XmlDocument xml = new XmlDocument();
			Args = xml.CreateElement("Args");
			ExtraFiles = xml.CreateElement("ExtraFiles");
			// Both launch flags start from IsPopup; SetLaunchParameters then rebuilds Args and can
			// drop any DisplayMode.
			LaunchNewInstance = node.IsPopup;
			LaunchOutsideBelrevo = node.IsPopup;
		}
		/// <summary>
		/// Replaces the Args node with one element per launch parameter.
		/// 
		/// Primarily used in the postcondition of: ShortcutItem FromComponentNode(ComponentNode).
		/// </summary>
		/// <param name="launchParams">Launch parameters, keyed by element name.</param>
		public bool SetLaunchParameters(Dictionary<string, string> launchParams)
		{
			// Dictionary for each launch param must exist.
			if (launchParams == null)
			{
				return false;
			}
			XmlDocument xml = new XmlDocument();
			Args = xml.CreateElement("Args");

			foreach (KeyValuePair<string, string> keyValue in launchParams)
			{
				// Each key becomes an element name, so a key that is not a valid XML name throws.
				XmlElement pair = xml.CreateElement(keyValue.Key);
				pair.InnerText = keyValue.Value;
				Args.AppendChild(pair);
			}
			return true;
		}

		public bool SetExtraFiles(HashSet<string> extraFiles)
		{
			// If no extra files, the pointer does not exist.
			if (extraFiles == null || !extraFiles.Any())
			{
				return false;
			}
			XmlDocument xml = new XmlDocument();
			ExtraFiles = xml.CreateElement("ExtraFiles");
			foreach (string extraFile in extraFiles)
			{
				XmlElement pair = xml.CreateElement("File");
				pair.InnerText = extraFile;
				ExtraFiles.AppendChild(pair);
			}
			return true;
		}

		public ShortcutComponent(XmlNode xml)
			: base(xml)
		{
			ComponentName = xml["ComponentName"].InnerText;
			PositionLua = (xml["lua_position"] != null) ? xml["lua_position"].InnerText : "";
			// Args and ExtraFiles still belong to the source document; ToXMLInternal imports
			// copies of them.
			Args = xml["Args"];
			LaunchNewInstance = (xml["LaunchNewInstance"] != null);
			// Determine whether to launch this outside belrevo.
			if (Args == null || Args["DisplayMode"] == null)
			{
				LaunchOutsideBelrevo = false;
			}
			else
			{
				// Check for these options in the args.
				string launchParam = Args["DisplayMode"].InnerText;
				// Any non-zero integer means outside, e.g. "2" gives true. Text that is neither an
				// integer nor a boolean leaves the default, false.
				if (int.TryParse(launchParam, out int result))
				{
					LaunchOutsideBelrevo = Convert.ToBoolean(result);
				}
				else if (bool.TryParse(launchParam, out bool boolResult))
				{
					LaunchOutsideBelrevo = boolResult;
				}
			}
			ExtraFiles = xml["ExtraFiles"];
		}
		public ShortcutComponent(ShortcutComponent shortcut)
			: base(shortcut)
		{
			Args = shortcut.Args;
			ComponentName = shortcut.ComponentName;
			PositionLua = shortcut.PositionLua;
			LaunchNewInstance = shortcut.LaunchNewInstance;
			LaunchOutsideBelrevo = shortcut.LaunchOutsideBelrevo;
			ExtraFiles = shortcut.ExtraFiles;
		}
		#endregion

		protected override List<XmlNode> ToXMLInternal(XmlDocument doc)
		{
			List<XmlNode> list = base.ToXMLInternal(doc);

			XmlNode type = doc.CreateElement("Type");
			type.InnerText = "Component";
			list.Add(type);
			XmlNode componentName = doc.CreateElement("ComponentName");
			componentName.InnerText = ComponentName;
			list.Add(componentName);
			XmlNode position = doc.CreateElement("lua_position");
			position.InnerText = PositionLua;
			list.Add(position);

			if (LaunchNewInstance)
				list.Add(doc.CreateElement("LaunchNewInstance"));

			// These have the potential to be null, so create ones if needed.
			if (Args == null)
			{
				// Created on the target document once and kept, so later saves reuse it.
				Args = doc.CreateElement("Args");
			}
			// Checking if DisplayMode-node exists. If it doesn't, create it.
			if (Args["DisplayMode"] == null)
			{
				// Uses Args' own document, which may differ from doc when Args came from loading
				// or from SetLaunchParameters.
				XmlNode displayMode = Args.OwnerDocument.CreateElement("DisplayMode");
				Args.AppendChild(displayMode);
			}
			// Set results of the DisplayMode node.
			Args["DisplayMode"].InnerText = (LaunchOutsideBelrevo) ? "1" : "0";
			// ImportNode makes a deep copy owned by doc; appending a node from another document
			// would throw.
			list.Add(doc.ImportNode(Args, true));

			if (ExtraFiles == null)
			{
				ExtraFiles = doc.CreateElement("ExtraFiles");
			}
			list.Add(doc.ImportNode(ExtraFiles, true));

			return list;
		}
	}

	public class ShortcutTab : LaunchableShortcut
	{
		#region Properties.
		/// <summary>
		/// Saved tab name. Can differ from what is shown to the user, but preferrably is the same.
		/// </summary>
		public string TabName
		{
			set { DisplayText = value; }
			get { return DisplayText; }
		}
		/// <summary>
		/// GUID unique to a tab that has been saved to a desktop.
		/// </summary>
		public string TabInstanceGUID { get; set; }
		/// <summary>
		/// GUID unique to a group of tabs of the same type.
		/// </summary>
		public string TabTypeGUID { get; set; }

		#region LaunchableShortcut.
		/// <summary>
		/// Check to see if shortcut is Tab.
		/// </summary>
		public override bool IsTab { get { return true; } set { } }
		#endregion
		#endregion

		#region Ctor.
		public ShortcutTab(XmlNode xml)
			: base(xml)
		{
			// Sometimes there's a TabInstanceGUID.
			if (xml["TabId"] != null)
			{
				TabInstanceGUID = xml["TabId"].InnerText;
			}
			// Other times, there's a TabTypeGUID instead.
			if (xml["TabTypeId"] != null)
			{
				TabTypeGUID = xml["TabTypeId"].InnerText;
			}
		}
		public ShortcutTab(ShortcutTab shortcut)
			: base(shortcut)
		{
			// The base copy already set DisplayText; this repeat has no further effect.
			TabName = shortcut.TabName;
			TabInstanceGUID = shortcut.TabInstanceGUID;
			TabTypeGUID = shortcut.TabTypeGUID;
		}
		/// <summary>
		/// Sets all default information for a saved tab.
		/// </summary>
		/// <param name="node">Node used to assume information about the tab.</param>
		public ShortcutTab(ComponentTab node)
			: base(node)
		{
			TabInstanceGUID = node.InstanceGUID;
			TabTypeGUID = node.TypeGUID;
			TabName = node.FullName + " Tab";
			Tooltip = TabName;
			// These tab names are from saved tabs, and at the time of development, 
			// no one was exactly sure if favorites was implemented. 
			// Thus, the code has to run here in case favorites do not have icontext.
			if (!string.IsNullOrEmpty(node.IconText))
			{
				ButtonText = node.IconText;
			}
			else // The first the characters of icon's text are assumed from the tab name.
			{
				// Fallback button text is the display text without spaces, cut to its first four
				// characters and upper-cased; e.g. "Order Book" becomes "ORDE".
				ButtonText = node.DisplayText;
				ButtonText = ButtonText.Replace(" ", "");
				ButtonText = ButtonText.Substring(0, (ButtonText.Length >= 4) ? 4 : ButtonText.Length);
				ButtonText = ButtonText.ToUpper();
			}
		}
		#endregion

		protected override List<XmlNode> ToXMLInternal(XmlDocument doc)
		{
			List<XmlNode> list = base.ToXMLInternal(doc);

			XmlNode type = doc.CreateElement("Type");
			type.InnerText = "Tab";
			list.Add(type);
			XmlNode caption = doc.CreateElement("Caption");
			caption.InnerText = TabName;
			list.Add(caption);

			/// These two elements are not always set ... odd.

			if (!string.IsNullOrEmpty(TabInstanceGUID))
			{
				XmlNode tabId = doc.CreateElement("TabId");
				tabId.InnerText = TabInstanceGUID;
				list.Add(tabId);
			}
			if (!string.IsNullOrEmpty(TabTypeGUID))
			{
				XmlNode tabTypeId = doc.CreateElement("TabTypeId");
				tabTypeId.InnerText = TabTypeGUID;
				list.Add(tabTypeId);
			}

			return list;
		}
	}

	public class LaunchableShortcut : ShortcutItem
	{
		private int _functionKey;

		#region Events.
		/// <summary>
		/// Handler used to notify FunctionKeyChanged event. 
		/// </summary>
		public delegate void FunctionKeyChangedHandler(string newVal, string oldVal);

		public event FunctionKeyChangedHandler FunctionKeyChanged;
		public void RaiseFunctionKeyChanged(string newVal, string oldVal)
		{
			if (FunctionKeyChanged != null)
			{
				FunctionKeyChanged(newVal, oldVal);
			}
		}
		#endregion

		#region Launchable Conversion.
		/// <summary>
		/// Serves as a trampoline for getting whether a component is a tab or a component.
		/// </summary>
		/// <param name="node">Node to determine component type from.</param>
		/// <returns>ShortcutTab or ShortcutComponent</returns>
		public static LaunchableShortcut FromComponentNode(ComponentNode node)
		{
			if (node is ComponentTab)
				return new ShortcutTab(node as ComponentTab);
			else
			{
				ShortcutComponent component = new ShortcutComponent(node);
				bool success = component.SetLaunchParameters(node.GetLaunchParameters());
				if (success)
				{
					component.DisplayText = node.DisplayText;
					component.Tooltip = node.Tooltip;
				}
				component.SetExtraFiles(node.GetExtraFiles());

				// A component whose launch parameters could not be set is thrown away and null is
				// returned.
				return success ? component : null;
			}
		}
		#endregion

		#region Ctor.
		public LaunchableShortcut(ComponentNode node)
			: base(node)
		{
			FunctionKey = "";
		}
		public LaunchableShortcut(XmlNode xml)
			: base(xml)
		{
			// Without a HotKey element, _functionKey stays 0, which is not negative, so
			// FunctionKey does not read as "None" and saving writes "0".
			XmlElement hotKeyNode = xml["HotKey"];
			if (hotKeyNode != null)
			{
				if (int.TryParse(hotKeyNode.InnerText, out int fcn))
				{
					// 112 to 123 are the virtual-key codes that KeyFromVirtualKey maps to F1
					// through F12; anything else is stored as no key.
					if (fcn >= 112 && fcn <= 123)
						_functionKey = fcn;
					else
						_functionKey = -1;
				}
				else
				{
					_functionKey = -1;
				}
			}
		}
		public LaunchableShortcut(LaunchableShortcut shortcut)
			: base(shortcut)
		{
			// Set before FunctionKeyChanged is copied, so this assignment notifies no listeners;
			// after it the copy shares the original's subscribers.
			FunctionKey = shortcut.FunctionKey;
			IsLaunchableShortcut = shortcut.IsLaunchableShortcut;
			FunctionKeyChanged = shortcut.FunctionKeyChanged;
		}
		#endregion

		#region LaunchableShortcut.
		/// <summary>
		/// Check to see if shortcut is Component.
		/// </summary>
		public sealed override bool IsLaunchableShortcut { get { return true; } set { } }

		/// <summary>
		/// Keyboard key that launches a shortcut.
		/// </summary>
		public string FunctionKey
		{
			get
			{
				if (_functionKey < 0)
					return "None";
				else
					return KeyInterop.KeyFromVirtualKey(_functionKey).ToString();
			}
			set
			{
				// The old value is taken before the change so listeners get both values, e.g.
				// ("F5", "None").
				string oldVal = FunctionKey;
				// A null value throws here; only "" or "None" clear the key.
				if (value.Equals("") || value.Equals("None"))
				{
					_functionKey = -1;
				}
				else if (Enum.TryParse(value, out Key keyVal))
				{
					// Only F1 to F12 are kept; a parseable key such as "A" clears the key.
					if (keyVal >= Key.F1 && keyVal <= Key.F12)
						_functionKey = KeyInterop.VirtualKeyFromKey(keyVal);
					else
						_functionKey = -1;
				}
				else
				{
					_functionKey = -1;
				}
				RaisePropertyChanged("FunctionKey");
				RaiseFunctionKeyChanged(FunctionKey, oldVal);
			}
		}
		#endregion

		protected override List<XmlNode> ToXMLInternal(XmlDocument doc)
		{
			List<XmlNode> list = base.ToXMLInternal(doc);

			XmlNode hotkey = doc.CreateElement("HotKey");
			// Written in invariant culture as a virtual-key code, with -1 for no key, so it parses
			// back in the XML constructor.
			hotkey.InnerText = _functionKey.ToString(CultureInfo.InvariantCulture);
			list.Add(hotkey);

			return list;
		}
	}
}
