using EvtaTra.Utilities;
using System;
using System.Collections;
using System.Windows;
using System.Windows.Controls;

namespace EvtaTra.UIControls.VBCompatibleControls
{
	/// <summary>
	/// This is a version of <see cref="ComboBox"/> used to make converting code from RalroMex VSTO to .NET easier.
	/// </summary>
	public class CompatibleComboBox : ComboBox
	{
		/// <summary>
		/// The control's part in its form, as the window's XAML names it: Caption, Value or Action.
		/// </summary>
		public string DMRole { get; set; }

		private ICollection _list;

		/// <summary>
		/// When this property is set to true, the combo box will maintain a tooltip set to its SelectedItem text.
		/// </summary>
		public bool ShouldUpdateTooltipAutomatically
		{
			get { return (bool)GetValue(ShouldUpdateTooltipAutomaticallyProperty); }
			set { SetValue(ShouldUpdateTooltipAutomaticallyProperty, value); }
		}

		// Using a DependencyProperty as the backing store for ShouldUpdateTooltipAutomatically.  This enables animation, styling, binding, etc...
		public static readonly DependencyProperty ShouldUpdateTooltipAutomaticallyProperty =
			DependencyProperty.Register(nameof(ShouldUpdateTooltipAutomatically), typeof(bool), typeof(CompatibleComboBox), new PropertyMetadata(false));

		/// <summary>
		/// When provided and <see cref="ShouldUpdateTooltipAutomatically"/> is true, this tooltip will be displayed when nothing is selected in the combo box.
		/// </summary>
		public string DefaultItemTooltip
		{
			get { return (string)GetValue(DefaultItemTooltipProperty); }
			set { SetValue(DefaultItemTooltipProperty, value); }
		}

		// Using a DependencyProperty as the backing store for DefaultItemTooltip.  This enables animation, styling, binding, etc...
		public static readonly DependencyProperty DefaultItemTooltipProperty =
			DependencyProperty.Register("DefaultItemTooltip", typeof(string), typeof(CompatibleComboBox), new PropertyMetadata(null));

		/// <summary>
		/// ListIndex Property emulation
		/// </summary>
		public int ListIndex
		{
			get { return SelectedIndex; }
			set { SelectedIndex = value; }
		}

		/// <summary>
		/// Enabled Property emulation
		/// </summary>
		public new bool Enabled
		{
			get { return IsEnabled; }
			set { IsEnabled = value; }
		}

		/// <summary>
		/// List Property emulation
		/// </summary>
		public ICollection List
		{
			get
			{
				if (_list == null)
				{
					// Items is returned until a list has been assigned; after that the assigned
					// collection is returned, even if Items is changed later.
					return Items;
				}
				return _list;
			}
			set
			{
				// Replaces all items, and null just empties the box. The items are copied into
				// Items, so later changes to the source collection do not show.
				Items.Clear();
				_list = value;
				if (value != null)
				{
					foreach (var o in value)
					{
						Items.Add(o);
					}
				}
			}
		}

		/// <summary>
		/// Value Property emulation
		/// </summary>
		public object Value
		{
			get
			{
				if (SelectedItem != null)
				{
					return SelectedItem;
				}
				if (IsEditable)
				{
					return Text;
				}
				// An empty string stands for no selection in a non-editable box.
				return "";
			}
			set
			{
				// When the value is not in Items, an editable box shows its text; a null value
				// there clears the text.
				if (Items.Contains(value))
				{
					SelectedItem = value;
				}
				else if (IsEditable)
				{
					Text = value?.ToString() ?? string.Empty;
				}
				else
				{
					// Any value not in the list clears the selection in a non-editable box.
					SelectedItem = null;
				}
			}
		}

		/// <summary>
		/// ListCount property emulation
		/// </summary>
		public int ListCount
		{
			get { return Items.Count; }
		}

		public int HelpContextID
		{
			get;
			set;
		}

		public void SetFocus()
		{
			Focus();
		}

		/// <summary>
		/// AddItem Method emulation
		/// </summary>
		/// <param name="o"></param>
		public void AddItem(object o)
		{

			Items.Add(o);
		}
		/// <summary>
		/// AddItem method emulation (insert item at index)
		/// </summary>
		/// <param name="o">item to add to collection</param>
		/// <param name="index">index to insert at</param>
		public void AddItem(object o, int index)
		{
			Items.Insert(index, o);
		}
		/// <summary>
		/// AddRange method emulation
		/// </summary>
		/// <param name="oc"></param>
		public void AddRange(object[] oc)
		{
			foreach (object o in oc)
			{
				Items.Add(o);
			}
		}

		/// <summary>
		/// RemoveItem Method emulation
		/// </summary>
		/// <param name="index"></param>
		public void RemoveItem(int index)
		{
			Items.RemoveAt(index);
		}

		/// <summary>
		/// Clear method emulation
		/// </summary>
		public void Clear()
		{
			Items.Clear();
		}

		/// <summary>
		/// Visible Property emulation
		/// </summary>
		public new bool Visible
		{
			get { return Visibility == Visibility.Visible; }
			set { Visibility = value ? Visibility.Visible : Visibility.Hidden; }
		}

		protected override void OnSelectionChanged(SelectionChangedEventArgs e)
		{
			base.OnSelectionChanged(e);
			try
			{
				TryUpdateTooltipAccordingToSelectedItem();
			}
			catch (Exception ex)
			{
				Logger.LogError(ex);
			}
		}

		private void TryUpdateTooltipAccordingToSelectedItem()
		{
			if (!ShouldUpdateTooltipAutomatically)
			{
				return;
			}
			if (SelectedItem != null && !string.IsNullOrEmpty(SelectedItem.ToString()))
			{
				ToolTip = SelectedItem.ToString();
				return;
			}
			// An empty default tooltip is stored as null so that no blank tooltip appears.
			ToolTip = string.IsNullOrEmpty(DefaultItemTooltip) ? null : DefaultItemTooltip;
		}
	}
}
