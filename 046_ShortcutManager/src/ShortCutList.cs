/*
 * ShortcutList keeps categories and their child shortcuts side by side in one flat observable
 * list. Its change handler hooks each added item's PropertyChanged and FunctionKeyChanged events
 * and unhooks them on removal. Along the way it sets or clears the Used flags in the shared static
 * FunctionKeyCollection for the key each launchable shortcut holds. Item property changes become a
 * Reset notification posted through Ctrl's dispatcher, so Ctrl must be set before any item raises
 * PropertyChanged. Removing a category also removes its children.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Linq;

namespace ShortcutManager
{
	public sealed class ShortcutList : ObservableCollection<ShortcutItem>
	{
		/// <summary>
		/// Owner control. node_PropertyChanged uses its Dispatcher, so this must be assigned before
		/// any item raises PropertyChanged.
		/// </summary>
		public ShortcutManagerControl Ctrl;

		public ShortcutList()
		{
			// Subscribing in the constructor means every change, including each Add made while
			// loading, passes through the handler.
			CollectionChanged += OnShortcutListChanged;
		}


		private void OnShortcutListChanged(object sender, NotifyCollectionChangedEventArgs args)
		{
			if (args.OldItems != null)
			{
				foreach (ShortcutItem item in args.OldItems)
				{
					if (item.IsLaunchableShortcut)
					{
						var temp = item as LaunchableShortcut;
						if (temp != null)
						{
							// Passing "None" as the new key and the item's key as the old one
							// clears the Used flag of the key the removed shortcut held; e.g.
							// removing a shortcut on "F3" frees F3.
							node_FunctionKeyChanged("None", temp.FunctionKey);
							temp.FunctionKeyChanged -= node_FunctionKeyChanged;
						}
					}
					item.PropertyChanged -= node_PropertyChanged;
				}
			}

			if (args.NewItems != null)
			{
				foreach (ShortcutItem item in args.NewItems)
				{
					item.PropertyChanged += node_PropertyChanged;
					if (item.IsLaunchableShortcut)
					{
						var temp = item as LaunchableShortcut;
						if (temp != null)
						{
							// Arguments are reversed from the removal case: the new shortcut's key
							// is marked Used, and "None" as the old key means nothing is cleared.
							node_FunctionKeyChanged(temp.FunctionKey, "None");
							temp.FunctionKeyChanged += node_FunctionKeyChanged;
						}
					}
				}
			}

			// This is so that when you move it the highlight doesn't disappear
			if (args.Action == NotifyCollectionChangedAction.Move)
				OnCollectionChanged(new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset));
		}


		/// <summary>
		/// BeginInvoke raises the Reset later on the control's dispatcher thread rather than inside
		/// the item's property setter, so views bound to the list re-read it once the change is
		/// complete.
		/// </summary>
		private void node_PropertyChanged(object sender, PropertyChangedEventArgs e)
		{
			Ctrl.Dispatcher.BeginInvoke(new Action(() =>
				{
					OnCollectionChanged(new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset));
				}));
		}

		/// <summary>
		/// Arguments are (new, old), matching the FunctionKeyChanged event. Equal values are
		/// ignored, "None" is never marked or cleared, and a name missing from
		/// FunctionKeyCollection is skipped.
		/// </summary>
		private void node_FunctionKeyChanged(string newVal, string oldVal)
		{
			if (newVal == oldVal) return;
			if (newVal != "None")
			{
				var test = ShortcutManagerControl.FunctionKeyCollection.FirstOrDefault(item => item.KeyName.Equals(newVal));
				if (test != null)
					test.Used = true;
			}

			if (oldVal != "None")
			{
				var test = ShortcutManagerControl.FunctionKeyCollection.FirstOrDefault(item => item.KeyName.Equals(oldVal));
				if (test != null)
					test.Used = false;
			}
		}


		protected override void RemoveItem(int index)
		{
			// Override remove item so that categories always remove sub items, but so that nothing else does.
			ShortcutItem item = Items[index];
			if (item.IsCategory)
			{
				var CatItem = (ShortcutCategory)item;
				// Iterate over a copy because each child's own RemoveItem calls Parent.Remove on
				// this category, which changes Children during the loop.
				var childrenCopy = new List<ShortcutItem>(CatItem.Children);
				foreach (ShortcutItem child in childrenCopy)
					Remove(child);
			}

			if (item.Parent != null)
				item.Parent.Remove(item as LaunchableShortcut);

			// The index read at the start is reused after the children are gone, so this relies on
			// the children lying after their category in the list, as PopulateShortcuts and Insert
			// place them.
			base.RemoveItem(index);
		}

		/// <summary>
		/// Swaps a new shortcut object into the place of the item at index. For a category's child,
		/// the matching slot in Children is replaced, keeping its position there. A top-level item
		/// is replaced in the list itself, while an item whose parent is not a category is left
		/// alone. The final Reset makes views refresh either way.
		/// </summary>
		public void UpdateShortcutParent(int index, LaunchableShortcut shortcut)
		{
			var currItem = Items[index];
			if (currItem.Parent != null && currItem.Parent.IsCategory)
			{
				var catIndex = Items[index].Parent.Children.FindIndex(child => child == currItem);
				if(catIndex != -1)
				{
					if (shortcut.IsTab)
						Items[index].Parent.Children[catIndex] = (ShortcutTab)shortcut;
					else
						Items[index].Parent.Children[catIndex] = (ShortcutComponent)shortcut;
				}
			}
			else if (currItem.Parent == null)
				this[index] = shortcut;
			OnCollectionChanged(new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset));
		}
	}


	/// <summary>
	/// Entry of the shared key table. ShortcutList sets Used when a shortcut takes this key and
	/// clears it when the shortcut gives it up.
	/// </summary>
	public class FunctionKey
	{
		public string KeyName { get; set; }
		public bool Used { get; set; } 

		public FunctionKey(string keyName)
		{
			KeyName = keyName;
			Used = false;
		}
	}
}
