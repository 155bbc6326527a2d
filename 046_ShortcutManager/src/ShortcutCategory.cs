using AllDisplaysDialog;
using BelreVo.Interop.AtlasLogging;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;

namespace ShortcutManager
{
	public class ShortcutCategory : ShortcutItem
	{
		/// <summary>
		/// Children of shortcut.
		/// </summary>
		public List<LaunchableShortcut> Children { get; set; }
		private bool _categoryExpanded;

		#region Ctor.
		public ShortcutCategory(XmlNode xml)
			: base(xml)
		{
			// Children must exist before FlattenAndAdd runs, because Add appends to it.
			Children = new List<LaunchableShortcut>();
			_categoryExpanded = xml["Expanded"] != null;

			// Nested child categories are not kept as categories; their launchable leaves are
			// hoisted into this one.
			if (xml["Child"] != null)
			{
				// A malformed child stops the flattening partway; the children added so far are
				// kept and the error is logged.
				try
				{
					FlattenAndAdd(xml);
				}
				catch (Exception e)
				{
					IAtlasLogger logger = new AtlasLoggerClass();
					logger.LogInfo(AtlasLoggingLevel.ERROR, "ShortcutManager",
						0, "ShortcutManager: Flattening categories failed: " + e.Message);
				}
			}
		}
		private void FlattenAndAdd(XmlNode node)
		{
			// Traverse all child nodes of the shortcut
			foreach (XmlNode child in node["Child"].ChildNodes)
			{
				// No children -> this is a LaunchableShortcut
				if (child["Child"] == null)
				{
					// If the element is not a component/tab -> empty element.
					if (ShortcutItem.FromXML(child) is LaunchableShortcut launchableShortcut)
					{
						Add(launchableShortcut);
					}
					else
					{
						IAtlasLogger logger = new AtlasLoggerClass();
						logger.LogInfo(AtlasLoggingLevel.ERROR, "ShortcutManager",
							0, "ShortcutManager: Could not interprete XML node as a LaunchableShortcut.");
					}
				}
				// recursively search through node
				else
				{
					FlattenAndAdd(child);
				}
			}
		}
		protected override List<XmlNode> ToXMLInternal(XmlDocument doc)
		{
			List<XmlNode> list = base.ToXMLInternal(doc);

			XmlNode type = doc.CreateElement("Type");
			type.InnerText = "Category";
			list.Add(type);
			// The base already emitted a Caption, so categories serialise two Caption elements
			// with the same text.
			XmlNode caption = doc.CreateElement("Caption");
			caption.InnerText = DisplayText;
			list.Add(caption);
			if (_categoryExpanded)
			{
				XmlNode expanded = doc.CreateElement("Expanded");
				list.Add(expanded);
			}

			XmlNode child = doc.CreateElement("Child");
			foreach (ShortcutItem item in Children)
			{
				XmlNode node = item.ToXML(doc);
				child.AppendChild(node);
			}
			list.Add(child);

			return list;
		}
		public ShortcutCategory(string name)
			: base(name)
		{
			Children = new List<LaunchableShortcut>();
			_categoryExpanded = false;
		}
		public ShortcutCategory(ShortcutCategory shortcut)
			: base(shortcut)
		{
			// Shares the list instance, so adding or removing on the copy also changes the
			// original category.
			Children = shortcut.Children;
			CategoryExpanded = shortcut.CategoryExpanded;
		}
		#endregion

		/// <summary>
		/// Returns true to distinguish this shortcut from other shortcuts.
		/// </summary>
		public override bool IsCategory
		{
			get { return true; }
			set { }
		}

		/// <summary>
		/// Adds a child to the category.
		/// </summary>
		/// <param name="shortcut">Shortcut item to be added.</param>
		public void Add(LaunchableShortcut shortcut)
		{
			Children.Add(shortcut);
			// A child's depth is always the parent's depth plus one, e.g. 1 becomes 2.
			shortcut.Depth = Depth + 1;
			shortcut.Parent = this;
		}
		/// <summary>
		/// Removes a child from the category.
		/// </summary>
		/// <param name="shortcut">Shortcut Item to be removed.</param>
		public void Remove(LaunchableShortcut shortcut)
		{
			Children.Remove(shortcut);
			// Decrements rather than resetting, so removing a child that was never added still
			// lowers its depth.
			shortcut.Depth--;
			shortcut.Parent = null;
		}

		/// <summary>
		/// Represents if this shortcut's children are visible or not.
		/// </summary>
		public bool CategoryExpanded
		{
			get { return _categoryExpanded; }
			set
			{
				_categoryExpanded = value;
				RaisePropertyChanged("CategoryExpanded");
			}
		}
	}
}
