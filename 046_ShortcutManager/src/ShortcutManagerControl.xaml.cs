/*
 * This control edits a list of shortcuts. It loads the list from the "Shortcuts" XML in
 * application state and writes it back on OK. Components from the AllDisplays picker arrive by its
 * selection event or by a Copy drag, and Insert turns them into launchable shortcuts. Rows dragged
 * within the grid with the Move effect are rearranged by Move. Categories and their children sit
 * flat in the ShortcutList with each category's children after it, and the view filter hides
 * children of collapsed categories. Hovering a category during a drag expands it, and hovering
 * near the grid's edges scrolls it.
 */
#region

using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media;
using System.Xml;
using AllDisplaysDialog;
using BelreVo.Platform.ApplicationInterface;
using DataGrid = System.Windows.Controls.DataGrid;

#endregion

namespace ShortcutManager
{
	public partial class ShortcutManagerControl
	{
		/// <summary>
		/// Static, so it is shared by every control instance. "None" means no key and is never
		/// marked Used by ShortcutList.
		/// </summary>
		public static readonly ObservableCollection<FunctionKey> FunctionKeyCollection = new ObservableCollection<FunctionKey>
			{
				new FunctionKey("None"), new FunctionKey("F1"), new FunctionKey("F2"), new FunctionKey("F3"),
				new FunctionKey("F4"), new FunctionKey("F5"), new FunctionKey("F6"), new FunctionKey("F7"),
				new FunctionKey("F8"), new FunctionKey("F9"), new FunctionKey("F10"), new FunctionKey("F11"),
				new FunctionKey("F12")
			};

		private readonly ShortcutList _shortcutList;

		private readonly ShortcutManagerApplication _application;

		/// <summary>
		/// Set by OnProperties when the dialog does not return true. OnAddCategory reads it to drop
		/// a category whose dialog was canceled, then clears it.
		/// </summary>
		private bool _userCanceledPropertiesDialog;

		// Declared outside of the method so that we get correct behavior during a drag
		private DateTime _hoverTimer;

		/// <summary>
		/// Category seen on the previous timed tick of ExpandCategoryMenu. A category expands only
		/// when two consecutive ticks land on it.
		/// </summary>
		private ShortcutCategory _lastHoveredCategory;

		private bool _hasExpanded;

		public ShortcutManagerControl(ShortcutManagerApplication app)
		{
			InitializeComponent();
			// Clears Used on the static keys, which may still hold marks from an earlier instance,
			// before PopulateShortcuts marks them again through ShortcutList.
			InitializeFunctionKeys();
			AllDisplays.ComponentSelected += OnAdd;
			// The list comes from the XAML resources, so the grid and this code share one
			// instance. Ctrl is set before any shortcut is added.
			_shortcutList = (ShortcutList)Resources["all_shortcuts"];
			_shortcutList.Ctrl = this;
			_application = app;
		}


		/// <summary>
		/// Runs from Load through the dispatcher, in this order: load the picker, attach drag
		/// handlers to its grid, then fill the shortcut list.
		/// </summary>
		public void SetupDragDropEvents(IApplicationState state)
		{
			AllDisplays.Load(new ApplicationState(state));

			AllDisplays.DisplayGrid.AllowDrop = true;
			AllDisplays.DisplayGrid.DragEnter += AllDisplaysDGCheckDropTarget;
			AllDisplays.DisplayGrid.DragLeave += AllDisplaysDGCheckDropTarget;
			AllDisplays.DisplayGrid.DragOver += AllDisplaysDGCheckDropTarget;
			AllDisplays.DisplayGrid.MouseMove += AllDisplaysDataGridMouseMove;

			PopulateShortcuts();
		}


		private void InitializeFunctionKeys()
		{
			foreach (FunctionKey item in FunctionKeyCollection)
				item.Used = false;
		}


		/// <summary>
		/// The root element's child nodes are the top-level items. Each category is added first and
		/// its children right after it, which gives the flat ordering that RemoveItem, Insert and
		/// Move rely on.
		/// </summary>
		private void PopulateShortcuts()
		{
			string shortcutXml;
			_application.State.Read("Shortcuts", out shortcutXml);

			// An empty stored value means nothing was saved, so the list stays empty.
			if (shortcutXml.Length == 0) 
				return;

			var doc = new XmlDocument();
			doc.Load(new StringReader(shortcutXml));

			foreach (XmlNode node in doc.FirstChild.ChildNodes)
			{
				var item = ShortcutItem.FromXML(node);
				_shortcutList.Add(item);
				if (!item.IsCategory) continue;

				var cat = (ShortcutCategory)item;
				foreach (LaunchableShortcut shortcut in cat.Children)
					_shortcutList.Add(shortcut);
			}
		}


		/// <summary>
		/// Handler for a picker selection. A null conversion is ignored. Otherwise the shortcut is
		/// inserted after the selected grid row and becomes the selection.
		/// </summary>
		private void OnAdd(ComponentNode node)
		{
			LaunchableShortcut item = LaunchableShortcut.FromComponentNode(node);
			if (item == null) 
				return;

			Insert(item, shortcutGrid.SelectedItem as ShortcutItem);
			shortcutGrid.SelectedItem = item;
		}


		/// <summary>
		/// The new category is appended, selected and opened in the properties dialog. If the
		/// dialog is canceled, the category is removed again.
		/// </summary>
		private void OnAddCategory(object sender, RoutedEventArgs e)
		{
			var item = new ShortcutCategory("New Category") { CategoryExpanded = true };
			_shortcutList.Add(item);

			shortcutGrid.Focus();
			shortcutGrid.SelectedItem = item;
			// The new category is the last row because categories always pass the view filter.
			shortcutGrid.SelectedIndex = shortcutGrid.Items.Count - 1;
			shortcutGrid.CurrentCell = new DataGridCellInfo(item, shortcutGrid.Columns[0]);
			OnProperties(sender, e); 

			if (_userCanceledPropertiesDialog)
			{
				_shortcutList.Remove(item);
				_userCanceledPropertiesDialog = false;
			}
		}


		/// <summary>
		/// Depth-first search of the visual tree that returns the first match in child order, or
		/// null if none is found.
		/// </summary>
		private static T FindVisualChild<T>(Visual parent) where T : Visual
		{
			T child = null;
			int childrenCount = VisualTreeHelper.GetChildrenCount(parent);
			for (int i = 0; i < childrenCount; i++)
			{
				var v = (Visual)VisualTreeHelper.GetChild(parent, i);
				child = v as T ?? FindVisualChild<T>(v);
				if (child != null)
					break;
			}
			return child;
		}


		private void shortcutGrid_KeyDown(object sender, KeyEventArgs e)
		{
			if (e.Key != Key.Return) return;
			
			OnProperties(sender, e);
			e.Handled = true;
		}


		/// <summary>
		/// Builds the dialog for the selected item's kind: category, tab, or otherwise component.
		/// The dialog is centered on this control by subtracting half its size from the control's
		/// centre in screen coordinates; e.g. a centre at (800,500) and a 400×300 dialog give Left
		/// 600, Top 350.
		/// </summary>
		private void OnProperties(object sender, RoutedEventArgs e)
		{
			var currItem = shortcutGrid.SelectedItem as ShortcutItem;
			if (currItem == null) 
				return;

			PropertiesDialog dialog = null;
			if (currItem.IsCategory)
				dialog = new PropertiesDialog((ShortcutCategory) currItem);
			else if (currItem.IsTab)
				dialog = new PropertiesDialog((ShortcutTab)currItem, FunctionKeyCollection);
			else
				dialog = new PropertiesDialog((ShortcutComponent)currItem, FunctionKeyCollection);
				
			dialog.WindowStartupLocation = WindowStartupLocation.Manual;
			Point ptg = new Point(ActualWidth / 2, ActualHeight / 2);
			ptg = PointToScreen(ptg);
			dialog.WindowStartupLocation = WindowStartupLocation.Manual;
			dialog.Top = ptg.Y - (dialog.Height / 2);
			dialog.Left = ptg.X - (dialog.Width / 2);

			if (dialog.ShowDialog() == true)
			{
				// The item is found by reference. UpdateShortcutParent swaps the new object into
				// the parent category's Children before the list slot is replaced, so both refer
				// to the dialog's object.
				ShortcutItem temp = _shortcutList.FirstOrDefault(i => i == currItem);
				int index = _shortcutList.IndexOf(temp);
				if (currItem.IsCategory)
					_shortcutList[index] = dialog.Category;
				else if (currItem.IsTab)
				{
					_shortcutList.UpdateShortcutParent(index, dialog.Tab);
					_shortcutList[index] = dialog.Tab;
				}
				else
				{
					_shortcutList.UpdateShortcutParent(index, dialog.Component);
					_shortcutList[index] = dialog.Component;
				}
				shortcutGrid.SelectedIndex = index;
				_userCanceledPropertiesDialog = false;
				dialog.Close();
			}
			else
				_userCanceledPropertiesDialog = true;
		}


		/// <summary>
		/// For a category, each child's key is freed and the child removed before the category
		/// itself. First expects every shortcut's FunctionKey to name an entry of
		/// FunctionKeyCollection, "None" included.
		/// </summary>
		private void OnRemove(object sender, RoutedEventArgs e)
		{
			var currItem = shortcutGrid.SelectedItem as ShortcutItem;
			if (currItem == null) 
				return;

			if (currItem.IsCategory)
			{
				var cat = (ShortcutCategory) currItem;
				var childrenCopy = new List<LaunchableShortcut>(cat.Children);

				foreach (LaunchableShortcut item in childrenCopy)
				{
                    FunctionKeyCollection.First(s => s.KeyName.Equals(item.FunctionKey)).Used = false;
				    _shortcutList.Remove(item);					
				}

				_shortcutList.Remove(cat);
				return;
			}

            FunctionKeyCollection.First(s => s.KeyName.Equals(((LaunchableShortcut)currItem).FunctionKey)).Used = false;
            _shortcutList.Remove(currItem);
		}


		/// <summary>
		/// A null target appends the shortcut. Otherwise it goes just after the target: into an
		/// expanded category, or into the target's own category when the target is a child. A
		/// collapsed category is skipped over, so the shortcut lands after its children at top
		/// level; e.g. a category at 2 with 3 children gives index 3 + 3 = 6.
		/// </summary>
		private void Insert(LaunchableShortcut source, ShortcutItem target)
		{
			if (target == null)
			{
				_shortcutList.Add(source);
				return;
			}

			int sourceIndex = _shortcutList.IndexOf(target) + 1;
			if (target.IsCategory)
			{
				if (((ShortcutCategory) target).CategoryExpanded)
					((ShortcutCategory) target).Add(source);
				else
					sourceIndex += ((ShortcutCategory) target).Children.Count;
			}
			else
			{
				if(target.Parent != null)
									target.Parent.Add(source);
			}
			_shortcutList.Insert(sourceIndex, source);
		}


		/// <summary>
		/// Handles drags within the grid, with a null target meaning the last item. A shortcut
		/// dropped on a category joins it, and one dropped on a shortcut is reordered or moved
		/// between categories. A category dropped on one of its own children is ignored. Other
		/// category drops just move the list entry.
		/// </summary>
		private void Move(ShortcutItem source, ShortcutItem target)
		{
			if (source == null) // During a drag, make sure we have a valid source shortcut before proceeding
				return;

			if (target == null) // Insert at end if null
				target = _shortcutList[_shortcutList.Count - 1];

			int sourceIndex = _shortcutList.IndexOf(source);
			int targetIndex = _shortcutList.IndexOf(target);

			if (sourceIndex == targetIndex) // dropped on self
				return;

			var category = target as ShortcutCategory; // Cast to ShortcutCategory, to check if we're goint into one of those

			if (category != null && target.IsCategory && !source.IsCategory)
				targetIndex += MoveShortcutListItemIntoCategory(source, category, sourceIndex, targetIndex);
			else if (!target.IsCategory && !source.IsCategory) // neither source nor target is a category
				ReorderShortcutListItems(source, target);
			else if (!target.IsCategory && target.Parent == source) // Can't have a category inside of a category
				return;
			
			_shortcutList.Move(sourceIndex, targetIndex);

			if (source.IsCategory) // Make sure if category is moved all of it's items move over as well
			{
				var sourceCategory = source as ShortcutCategory;
				if (sourceCategory == null)
					return;

				// Children follow one by one. Moving up, both indices step each time: with
				// A,B,Cat,c1,c2 and Cat moved to 0, Move(3,1) then Move(4,2) gives Cat,c1,c2,A,B.
				// Moving down, each Move takes the next child now at sourceIndex and places it
				// after the category.
				foreach (var currChild in sourceCategory.Children)
				{
					if (sourceIndex > targetIndex)
					{
						sourceIndex++; // Add one because we're going to be adding the category plus how ever many sub nodes there are
						targetIndex++;
					}
					_shortcutList.Move(sourceIndex, targetIndex); // Move the children as well
				}
			}
		}


		/// <summary>
		/// Returns 0 and changes nothing when the source is already in this category. Otherwise the
		/// source is detached from any old category and added to the target's Children.
		/// </summary>
		private static int MoveShortcutListItemIntoCategory(ShortcutItem source, ShortcutCategory target, int oldIndex, int newIndex)
		{
			if (target.Children.Contains(source))
				return 0;

			if (source.Parent != null)
				source.Parent.Remove((LaunchableShortcut)source);

			target.Add((LaunchableShortcut) source);
			return oldIndex > newIndex ? 1 : 0;
		}


		/// <summary>
		/// With a shared parent, the target's position is read before the source is removed, then
		/// the source is inserted there. For children [a,b,c], c onto a gives [c,a,b] and a onto c
		/// gives [b,c,a]. Otherwise the source leaves its category and joins the target's, or
		/// becomes top-level when the target has none.
		/// </summary>
		private static void ReorderShortcutListItems(ShortcutItem source, ShortcutItem target)
		{
			if (target.Parent != null && source.Parent != null && source.Parent == target.Parent)
			{
				var targetIndex = target.Parent.Children.FindIndex(child => child == target);
				var sourceIndex = source.Parent.Children.FindIndex(child => child == source);
				source.Parent.Children.RemoveAt(sourceIndex);
				target.Parent.Children.Insert(targetIndex, (LaunchableShortcut)source);
			}
			else
			{
				if (source.Parent != null)
					source.Parent.Remove((LaunchableShortcut) source);
				if (target.Parent != null)
					target.Parent.Add((LaunchableShortcut) source);
			}
		}


		/// <summary>
		/// Shared by DragEnter, DragLeave and DragOver on the picker grid. Outside any row the
		/// effect is None, while over a row with an item the event is marked handled.
		/// </summary>
		private void AllDisplaysDGCheckDropTarget(object sender, DragEventArgs e)
		{
			var row = FindVisualParent<DataGridRow>(e.OriginalSource as UIElement);
			if (row == null)
				e.Effects = DragDropEffects.None;

			if (row == null || row.Item == null) 
				return;
			
			e.Handled = true;
		}


		/// <summary>
		/// A drag starts only from a selected row with the left button down. The payload is the
		/// row's ComponentNode, which DataGridDrop tells apart from grid rows with
		/// GetData&lt;ComponentNode&gt;.
		/// </summary>
		private void AllDisplaysDataGridMouseMove(object sender, MouseEventArgs e)
		{
			if (e.LeftButton != MouseButtonState.Pressed) 
				return; // Have to have a left clilck to start drag drop operation

			var row = FindVisualParent<DataGridRow>(e.OriginalSource as FrameworkElement);

			if (row != null && row.IsSelected)
			{
				var item = row.Item as ComponentNode;
				DragDrop.DoDragDrop(row, item, DragDropEffects.Copy); // Show the copy arrow because I'm dragging
			}
		}


		/// <summary>
		/// Same as the picker version, but the payload is a ShortcutItem, which DataGridDrop passes
		/// to Move.
		/// </summary>
		private void DataGridMouseMove(object sender, MouseEventArgs e)
		{
			if (e.LeftButton != MouseButtonState.Pressed) 
				return; // Have to have a left clilck to start drag drop operation

			var row = FindVisualParent<DataGridRow>(e.OriginalSource as FrameworkElement);

			if (row != null && row.IsSelected)
			{
				var item = row.Item as ShortcutItem;
				DragDrop.DoDragDrop(row, item, DragDropEffects.Move); // Show the move arrow because I'm moving
			}

		}


		/// <summary>
		/// Walks up from the element itself. A null element or no match gives null.
		/// </summary>
		private static T FindVisualParent<T>(UIElement element) where T : UIElement
		{
			for (var parent = element; parent != null; parent = VisualTreeHelper.GetParent(parent) as UIElement)
			{
				var current = parent as T;
				if (current != null)
					return current;
			}
			return null;
		}


		/// <summary>
		/// Runs on every drag-over, but acts only when more than 500 ms have passed since the last
		/// tick. A first tick over a category records it, and the next tick on the same category
		/// expands it. Moving to another item between ticks clears the record. E.g. hovering from
		/// t=0 records at about 0.6 s and expands at about 1.2 s.
		/// </summary>
		private void ExpandCategoryMenu(ShortcutItem currentItem, DataGridRow row, DragEventArgs e)
		{
			if (!(currentItem is ShortcutCategory) || _lastHoveredCategory != (currentItem as ShortcutCategory))
				_lastHoveredCategory = null;

			if (_hoverTimer == default(DateTime))
				_hoverTimer = DateTime.Now;
			
			if ((DateTime.Now - _hoverTimer).TotalMilliseconds <= 500)
				return;

			_hoverTimer = DateTime.Now;

			UpdateLogicalScrolling(row, e);

			if (row == null || !currentItem.IsCategory)
			{
				_lastHoveredCategory = null;
				return;
			}

			if (_lastHoveredCategory == null)
			{
				_lastHoveredCategory = currentItem as ShortcutCategory;
				_hasExpanded = false;
			}
			else if (_lastHoveredCategory == (currentItem as ShortcutCategory) && _hasExpanded == false)
			{
				_lastHoveredCategory.CategoryExpanded = true;
				_lastHoveredCategory = null;
			}
			else
				_lastHoveredCategory = null;
		}


		/// <summary>
		/// The ScrollViewer is taken from the grid's first visual child when that child is a
		/// Decorator. A cursor within two row heights of either edge scrolls one line; with
		/// 20-pixel rows in a 300-pixel grid, y≤40 scrolls up and y≥260 scrolls down.
		/// </summary>
		private void UpdateLogicalScrolling(DataGridRow row, DragEventArgs e)
		{
			ScrollViewer scrollViewer = null;
			if (shortcutGrid.Items.Count > 0)
			{
				var parent = VisualTreeHelper.GetChild(shortcutGrid, 0) as Decorator;
				if (parent != null)
					scrollViewer = parent.Child as ScrollViewer;
			}

			if (scrollViewer == null) 
				return;
			
			Point p = e.GetPosition(shortcutGrid);
			if (p.Y <= row.ActualHeight * 2)
				scrollViewer.LineUp();

			if (p.Y >= shortcutGrid.ActualHeight - (row.ActualHeight * 2))
				scrollViewer.LineDown();
		}


		/// <summary>
		/// Anything outside shortcutGrid gets None. A ComponentNode gets Copy unless it is a
		/// category, and other payloads get Move. Over an expanded category or a child row, an
		/// incoming category is refused, since categories cannot nest.
		/// </summary>
		private void DataGridCheckDropTarget(object sender, DragEventArgs e)
		{
			e.Handled = true;

			if (FindVisualParent<DataGrid>(e.OriginalSource as UIElement) != shortcutGrid)
			{
				e.Effects = DragDropEffects.None;
				return;
			}

			var component = GetData<ComponentNode>(e.Data); // ComponentNode from AllDisplaysControl
			if (component == null)
				e.Effects = DragDropEffects.Move; // Show the move arrow if we're moving class shortcuts inside of shortcut manager
			else if (!component.IsCategory)
				e.Effects = DragDropEffects.Copy; // Show the copy arrow if we're putting a lib shortcut inside of the shortcut manager
			else
			{
				e.Effects = DragDropEffects.None;
				return;
			}

			var row = FindVisualParent<DataGridRow>(e.OriginalSource as UIElement);
			if (row == null || row.Item == null) 
				return;

			var currentItem = row.Item as ShortcutItem;
			var category = currentItem as ShortcutCategory;
			if (category != null && category.CategoryExpanded
			    || currentItem != null && currentItem.Parent != null)
			{
				var incomingItem = GetData<ShortcutItem>(e.Data);
				if (incomingItem != null && incomingItem.IsCategory)
					e.Effects = DragDropEffects.None;
			}

			ExpandCategoryMenu(currentItem, row, e);
			
		}


		/// <summary>
		/// Reads the data in its first listed format and returns null when that is not a T, which
		/// is how callers tell picker nodes from shortcut rows.
		/// </summary>
		private T GetData<T>(IDataObject data) where T : class
		{
			return data.GetData(data.GetFormats()[0]) as T;
		}


		/// <summary>
		/// The target is the row's item. A drop on empty space in shortcutGrid targets the last
		/// item, and anything else gives null, which Insert and Move treat as the end. Hover state
		/// is reset afterward so the next drag starts fresh.
		/// </summary>
		private void DataGridDrop(object sender, DragEventArgs e)
		{
			e.Effects = DragDropEffects.None;
			e.Handled = true; // Marked as handled but if we're dropping on nothing just place it at the end

			var row = FindVisualParent<DataGridRow>(e.OriginalSource as UIElement);
			ShortcutItem target = null;
			if (row != null)
				target = row.Item as ShortcutItem;
			else if (FindVisualParent<DataGrid>(e.OriginalSource as UIElement) == shortcutGrid && shortcutGrid.Items.Count > 0)
				target = shortcutGrid.Items[shortcutGrid.Items.Count - 1] as ShortcutItem;

			var node = GetData<ComponentNode>(e.Data);

			if(node != null)
			{
				var source = LaunchableShortcut.FromComponentNode(node);
				if (source != null)
				{
					Insert(source, target);
					shortcutGrid.SelectedItem = source;
				}
			}
			else
				Move(GetData<ShortcutItem>(e.Data), target);

			_lastHoveredCategory = null;
			_hoverTimer = default(DateTime);
		}


		/// <summary>
		/// OK records DialogCanceled as false and saves before closing, while Cancel records true
		/// and saves nothing.
		/// </summary>
		private void OnOk(object sender, RoutedEventArgs e)
		{
			((IApplicationState)_application.State).Write("DialogCanceled", false);
			Save();
			_application.Close();
		}


		private void OnCancel(object sender, RoutedEventArgs e)
		{
			((IApplicationState)_application.State).Write("DialogCanceled", true);
			_application.Close();
		}


		/// <summary>
		/// Only top-level items are written, so children reach the XML only through their
		/// category's element, the form PopulateShortcuts reads back.
		/// </summary>
		private void Save()
		{
			var doc = new XmlDocument();
			XmlNode shortcutsNode = doc.CreateElement("Shortcuts");

			foreach (ShortcutItem shortcut in _shortcutList)
			{
				if (shortcut.Parent == null) // Only add items that have no parent
					shortcutsNode.AppendChild(shortcut.ToXML(doc));
			}
			doc.AppendChild(shortcutsNode);
			_application.State.Write("Shortcuts", doc.OuterXml);
		}


		/// <summary>
		/// Categories and top-level shortcuts are always shown, while a category's children are
		/// shown only while it is expanded. Anything that is not a ShortcutItem is rejected.
		/// </summary>
		private void CollectionViewSource_Filter(object sender, FilterEventArgs e)
		{
			e.Accepted = false;
			var item = e.Item as ShortcutItem;
			if (item == null)
				return;

			if (item.IsCategory)
			{
				e.Accepted = true;
				return;
			}

			var parent = item.Parent;
			e.Accepted = parent == null || parent.CategoryExpanded;
		}


		/// <summary>
		/// A double-click on an ImageButton inside the grid does not open the dialog; any other
		/// double-click does.
		/// </summary>
		private void OnGridDoubleClick(object sender, MouseButtonEventArgs e)
		{
			if (FindVisualParent<BelreVo.Platform.Presentation.ImageButton>(e.OriginalSource as FrameworkElement) != null) return;
			OnProperties(sender, e);
		}
	}
}
