using EvtaTra.Utilities;
using EvtaTra.Utilities.ExtensionMethods;
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace EvtaTra.UIControls.VBCompatibleControls
{
	/// <summary>
	/// This class provides a pass-through of keyboard focus events from the highlighted DataGridCell to the buttons inside that DataGridCell without the button actually taking focus. 
	/// <para>This is useful if a user is navigating a populated DataGrid solely with the arrow keys and wishes to use the space bar to trigger any buttons in the selected DataGridCell.</para>
	/// </summary>
	public class DataGridCellButton : Button
	{
		/// <summary>
		/// Construct a DataGridCellButton.
		/// </summary>
		public DataGridCellButton()
		{
			// The parent cell is not in the visual tree until the button is loaded, so the lookup
			// waits for Loaded.
			Loaded += DataGridCellButton_Loaded;
		}

		private void DataGridCellButton_Loaded(object sender, RoutedEventArgs e)
		{
			try
			{
				FindAndHookContainerCellEvents();
			}
			catch (Exception ex)
			{
				Logger.LogError(ex);
			}
		}

		/// <summary>
		/// Returns the container data grid cell, finding it if it hasn't already been found.
		/// </summary>
		private DataGridCell ContainerCell => _containerCell ?? FindAndHookContainerCellEvents();

		/// <summary>
		/// This method finds the container <see cref="DataGridCell"/> (the container cell) and hooks up the event handlers for that container cell <see cref="DataGridCell"/> to manage keyboard focus.
		/// This method returns the <see cref="DataGridCell"/> or null if no container cell exists.
		/// </summary>
		private DataGridCell FindAndHookContainerCellEvents()
		{
			if (_containerCell != null)
			{
				return _containerCell;
			}
			// Null when the button is not inside a DataGridCell; the lookup is then tried again on
			// each later access.
			_containerCell = this.TryFindParent<DataGridCell>();
			if (_containerCell != null)
			{
				// Subscribes once, because a cached cell returns early above.
				_containerCell.GotKeyboardFocus += ContainerCell_GotKeyboardFocus;
			}
			return _containerCell;
		}

		/// <summary>
		/// Store the container data grid cell such that this class doesn't have to search for it repeatedly.
		/// </summary>
		private DataGridCell _containerCell;

		/// <summary>
		/// This event handler transfers focus to this button when its container cell receives keyboard focus.
		/// It also prevents repetitive or circular calls to <see cref="Focus()"/>.
		/// </summary>
		private void ContainerCell_GotKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
		{
			try
			{
				// While Shift+Tab sends focus back to the cell, the flag stops the cell from
				// handing focus straight back to the button.
				if (!_isChangingFocus && !IsFocused)
				{
					Focus();
				}
			}
			catch (Exception ex)
			{
				Logger.LogError(ex);
			}
		}

		/// <summary>
		/// Flag that prevents <see cref="ContainerCell_GotKeyboardFocus"/> from looping if focus change has already been requested.
		/// </summary>
		private bool _isChangingFocus;

		/// <summary>
		/// This method sets focus to the container cell when the user has indicated shift-tab and the button is currently focused.
		/// </summary>
		protected override void OnPreviewKeyDown(KeyEventArgs e)
		{
			try
			{
				if (e.Key == Key.Tab && Keyboard.Modifiers == ModifierKeys.Shift)
				{
					_isChangingFocus = true;
					try
					{
						// Focus moves to the cell before base handling, so Shift+Tab leaves the
						// button by way of its cell.
						ContainerCell?.Focus();
					}
					finally
					{
						_isChangingFocus = false;
					}
				}
			}
			catch (Exception ex)
			{
				Logger.LogError(ex);
			}
			base.OnPreviewKeyDown(e);
		}
	}
}
