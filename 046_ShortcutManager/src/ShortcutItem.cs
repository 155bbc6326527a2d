using AllDisplaysDialog;
using BelreVo.Interop.AtlasLogging;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Media;
using System.Xml;
using Color = System.Drawing.Color;

namespace ShortcutManager
{
	/// <summary>
	/// Base for categories, tabs and components; colours are stored as System.Drawing values so
	/// they can be written as Win32 integers in the XML.
	/// </summary>
	public abstract class ShortcutItem : INotifyPropertyChanged
	{
		private string _displayText;
		private Color _fgColor;
		private Color _bgColor;
		private string _buttonText;

		/// <summary>
		/// The item's name.
		/// </summary>
		public string DisplayText
		{
			get { return _displayText; }
			set
			{
				_displayText = value;
				RaisePropertyChanged("DisplayText");
			}
		}
		/// <summary>
		/// How deep down in the tree structure this node is.
		/// </summary>
		public int Depth { get; set; }
		/// <summary>
		/// Displayed depth of Shortcut.
		/// </summary>
		public int DisplayDepth { get { return Depth; } }
		/// <summary>
		/// Show in right click menu?
		/// </summary>
		public bool ShowInRightClickMenu { get; set; }
		/// <summary>
		/// Show in toolbar.
		/// </summary>
		public bool ShowInToolbar { get; set; }
		/// <summary>
		/// Tooltip of Shortcut.
		/// </summary>
		public string Tooltip { get; set; }
		/// <summary>
		/// Nullable ShortcutCategory parent.
		/// </summary>
		public ShortcutCategory Parent { get; set; }

		/// <summary>
		/// The Foreground Color of the Shortcut icon/button.
		/// </summary>
		public System.Windows.Media.Color Foreground
		{
			// Alpha is kept on store but FromRgb in the getter always reports it as 255.
			set { _fgColor = Color.FromArgb(value.A, value.R, value.G, value.B); }
			get { return System.Windows.Media.Color.FromRgb(_fgColor.R, _fgColor.G, _fgColor.B); }
		}
		/// <summary>
		/// The Background Color of the Shortcut icon/button.
		/// </summary>
		public System.Windows.Media.Color Background
		{
			set { _bgColor = Color.FromArgb(value.A, value.R, value.G, value.B); }
			get { return System.Windows.Media.Color.FromRgb(_bgColor.R, _bgColor.G, _bgColor.B); }
		}
		/// <summary>
		/// Text that shows on the icon in BelreVo main.
		/// </summary>
		public string ButtonText
		{
			get { return _buttonText; }
			set
			{
				_buttonText = value;
				RaisePropertyChanged("ButtonText");
				// ShortcutKey is derived from ButtonText, so it is notified too.
				RaisePropertyChanged("ShortcutKey");
			}
		}
		/// <summary>
		/// Text that shows on the icon in BelreVo main.
		/// This property is different from ButtonText in the sense that when setting this 
		/// property, a leading @ is removed.
		/// </summary>
		public string ShortcutKey
		{
			get
			{
				// This value may not have been set.
				if (!string.IsNullOrEmpty(ButtonText))
				{
					// "@" is prefixed only on read; the setter strips a single leading "@", so
					// "@F1" and "F1" store the same text. An empty or null ButtonText reads as "".
					return '@' + ButtonText;
				}
				else
				{
					return ""; 
				}
			}
			// Do not allow people to tack on '@'s.
			set { ButtonText = (!string.IsNullOrEmpty(value) && value[0].Equals('@')) ? value.Substring(1) : value; }
		}

		#region Ctor.
		public ShortcutItem(ComponentNode node)
		{
			ShowInRightClickMenu = true;
			ShowInToolbar = true;
			Foreground = node.ForegroundColor;
			Background = node.BackgroundColor;
			DisplayText = node.Caption;
			Parent = null;
			Tooltip = node.Tooltip;
			ButtonText = node.IconText;
			Depth = 1;
		}
		/// <summary>
		/// BtnFGColor, BtnBGColor, Caption, IconText and Tooltip must all be present, or the
		/// indexer returns null and parsing throws. Presence alone of OnMenu and OnToolBar means
		/// true.
		/// </summary>
		public ShortcutItem(XmlNode xml)
		{
			Parent = null;
			Depth = 1;

			ShowInRightClickMenu = (xml["OnMenu"] != null);
			ShowInToolbar = (xml["OnToolBar"] != null);

			int fgHTML = int.Parse(xml["BtnFGColor"].InnerText);
			// The colour is stored as a Win32 integer, i.e. in BGR byte order, matching ToWin32 in
			// ToXMLInternal.
			_fgColor = ColorTranslator.FromWin32(fgHTML);
			int bgHTML = int.Parse(xml["BtnBGColor"].InnerText);
			_bgColor = ColorTranslator.FromWin32(bgHTML);

			DisplayText = xml["Caption"].InnerText;
			ButtonText = xml["IconText"].InnerText;
			Tooltip = xml["Tooltip"].InnerText;
		}
		public ShortcutItem(string name)
		{
			DisplayText = name;

			ShowInRightClickMenu = true;
			ShowInToolbar = true;
			// Alpha 0 here is lost on read, because the getters rebuild with FromRgb.
			_fgColor = Color.FromArgb(0, 255, 255, 255);
			_bgColor = Color.FromArgb(0, 0, 0, 204);
			Parent = null;
			Depth = 1;
		}
		public ShortcutItem(ShortcutItem shortcut)
		{
			Background = shortcut.Background;
			ButtonText = shortcut.ButtonText;
			DisplayText = shortcut.DisplayText;
			Depth = shortcut.Depth;
			Foreground = shortcut.Foreground;
			Parent = shortcut.Parent;
			ShowInRightClickMenu = shortcut.ShowInRightClickMenu;
			ShowInToolbar = shortcut.ShowInToolbar;
			Tooltip = shortcut.Tooltip;
			// Copies the subscriber list, so listeners on the original also receive change events
			// from the copy made afterwards.
			PropertyChanged = shortcut.PropertyChanged;
		}
		#endregion
		#region INotifyPropertyChanged.
		public event PropertyChangedEventHandler PropertyChanged;
		protected void RaisePropertyChanged(string propertyName)
		{
			if (PropertyChanged != null)
				PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
		}
		#endregion

		/// <summary>
		/// Check to see if shortcut is Category.
		/// </summary>
		public virtual bool IsCategory { get { return false; } set { } }
		/// <summary>
		/// Check to see if shortcut is Tab.
		/// </summary>
		public virtual bool IsTab { get { return false; } set { } }
		/// <summary>
		/// Check to see if shortcut is Component.
		/// </summary>
		public virtual bool IsLaunchableShortcut { get { return false; } set { } }
		/// <summary>
		/// Check to see if component can be launched outside of BelreVo.
		/// </summary>
		public bool CanLaunchOutside { get { return false; } }

		/// <summary>
		/// Create a new shortcut item from an XML node.
		/// </summary>
		/// <param name="xml">XML node to parse.</param>
		/// <returns>A ShortcutComponent, ShortcutTab or ShortcutCategory based on the xml.</returns>
		public static ShortcutItem FromXML(XmlNode xml)
		{
			// Load the xml info into it's appropriate shortcut.
			ShortcutItem shortcut = null;
			XmlElement type = xml["Type"];
			if (type != null)
			{
				// An unknown or missing Type returns null, and callers must handle it.
				switch (type.InnerText)
				{
					case "Component":
						shortcut = new ShortcutComponent(xml);
						break;
					case "Tab":
						shortcut = new ShortcutTab(xml);
						break;
					case "Category":
						shortcut = new ShortcutCategory(xml);
						break;
				}
			}
			return shortcut;
		}

		/// <summary>
		/// Convert to XML node.
		/// </summary>
		/// <param name="doc">XMLDocument to add node to.</param>
		/// <returns>XML Node just created.</returns>
		public XmlNode ToXML(XmlDocument doc)
		{
			// Every item is wrapped in a "Shortcut" element whose children come from the most
			// derived ToXMLInternal.
			XmlNode node = doc.CreateElement("Shortcut");
			foreach (XmlNode child in ToXMLInternal(doc))
			{
				node.AppendChild(child);
			}
			return node;
		}
		/// <summary>
		/// Internal conversion to XML node, so that different ShortcutItems can
		/// specialize their own Shortcut node elements.
		/// </summary>
		/// <param name="doc">XMLDocument to add node to.</param>
		/// <returns>XML Node just created.</returns>
		protected virtual List<XmlNode> ToXMLInternal(XmlDocument doc)
		{
			List<XmlNode> list = new List<XmlNode>();

			XmlNode fgHTML = doc.CreateElement("BtnFGColor");
			fgHTML.InnerText = ColorTranslator.ToWin32(_fgColor).ToString();
			list.Add(fgHTML);
			XmlNode bgHTML = doc.CreateElement("BtnBGColor");
			bgHTML.InnerText = ColorTranslator.ToWin32(_bgColor).ToString();
			list.Add(bgHTML);
			if (ShowInRightClickMenu)
				list.Add(doc.CreateElement("OnMenu"));
			if (ShowInToolbar)
				list.Add(doc.CreateElement("OnToolBar"));

			XmlNode tooltip = doc.CreateElement("Tooltip");
			tooltip.InnerText = Tooltip;
			list.Add(tooltip);
			XmlNode icon = doc.CreateElement("IconText");
			icon.InnerText = ButtonText;
			list.Add(icon);
			XmlNode caption = doc.CreateElement("Caption");
			caption.InnerText = DisplayText;
			list.Add(caption);

			return list;
		}
	}
}
