using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Markup;
using Color = System.Drawing.Color;

namespace ShortcutManager
{
	/// <summary>
	/// Interaction logic for PropertiesDialog.xaml
	/// </summary>
	public partial class PropertiesDialog : Window
	{
		// Values used to bind to the FG and BG ColorPickers.
		private Color _fgColor;
		/// <summary>
		/// Kept as System.Drawing colours so the dialog round-trips through the same conversion as
		/// ShortcutItem's colour properties.
		/// </summary>
		private Color _bgColor;

		public ShortcutComponent Component { get; private set; }
		public ShortcutCategory Category { get; private set; }
		public ShortcutTab Tab { get; private set; }
		public bool IsComponent { get; set; }
		public bool IsCategory { get; set; }
		public bool IsTab { get; set; }

		public string DisplayText { get; set; }
		public string ShortcutTooltip { get; set; }

		public string FunctionKey { get; set; }
		public string ButtonText { get; set; }

		/// <summary>
		/// The setter keeps the alpha but the getter rebuilds with FromRgb, so reads always return
		/// alpha 255; e.g. setting (0,255,255,255) reads back as (255,255,255,255).
		/// </summary>
		public System.Windows.Media.Color ShortcutForeground
		{
			set { _fgColor = Color.FromArgb(value.A, value.R, value.G, value.B); }
			get { return System.Windows.Media.Color.FromRgb(_fgColor.R, _fgColor.G, _fgColor.B); }
		}
		public System.Windows.Media.Color ShortcutBackground
		{
			set { _bgColor = Color.FromArgb(value.A, value.R, value.G, value.B); }
			get { return System.Windows.Media.Color.FromRgb(_bgColor.R, _bgColor.G, _bgColor.B); }
		}
		public bool ShowInRightClickMenu { get; set; }
		public bool ShowInToolbar { get; set; }
		public bool LaunchOutsideBelrevo { get; set; }
		public bool LaunchNewInstance { get; set; }

		public ObservableCollection<FunctionKey> KeyCollection { get; set; }

		/// <summary>
		/// Edits go to a copy of the shortcut; the caller reads the result from Category after
		/// DialogResult is true.
		/// </summary>
		public PropertiesDialog(ShortcutCategory shortcut)
		{
			InitializeComponent();

			// The copy shares the original's Children list and PropertyChanged handlers, so only
			// scalar edits stay isolated until OK.
			Category = new ShortcutCategory(shortcut);
			IsComponent = false;
			IsCategory = true;
			IsTab = false;
			// Set All Inherited Values.
			InitShortcutItemData(shortcut);
			// DataContext is set last; the bindings read the dialog's plain properties once, since
			// they raise no change notifications.
			DataContext = this;
		}
		public PropertiesDialog(ShortcutTab shortcut, IEnumerable<FunctionKey> functionKeyCollection)
		{
			InitializeComponent();

			Tab = new ShortcutTab(shortcut);
			IsComponent = false;
			IsCategory = false;
			IsTab = true;
			// Set All Inherited Values.
			InitShortcutItemData(shortcut);
			// Set ShortcutComponent values.
			FunctionKey = shortcut.FunctionKey;
			ButtonText = shortcut.ButtonText;

			KeyCollection = new ObservableCollection<FunctionKey>(functionKeyCollection);
			// Un-marks the edited shortcut's own key so the ComboBox keeps it selectable; every
			// other used key stays disabled by the Used trigger.
			SetFunctionKeyAvailability(false);
			DataContext = this;
		}
		/// <summary>
		/// Component is an edited copy; FunctionKey, ButtonText and the launch flags are mirrored
		/// into dialog properties and written back only in OnOk.
		/// </summary>
		public PropertiesDialog(ShortcutComponent shortcut, IEnumerable<FunctionKey> functionKeyCollection)
		{
			InitializeComponent();

			Component = new ShortcutComponent(shortcut);
			IsComponent = true;
			IsCategory = false;
			IsTab = false;
			// Set All Inherited Values.
			InitShortcutItemData(shortcut);
			// Set ShortcutComponent values.
			FunctionKey = shortcut.FunctionKey;
			ButtonText = shortcut.ButtonText;
			LaunchOutsideBelrevo = shortcut.LaunchOutsideBelrevo;
			LaunchNewInstance = shortcut.LaunchNewInstance;

			KeyCollection = new ObservableCollection<FunctionKey>(functionKeyCollection);
			SetFunctionKeyAvailability(false);
			DataContext = this;
		}

		/// <summary>
		/// Marks the function key of the edited ShortcutItem as used or available in the dialog.
		/// </summary>
		/// <param name="isCurrentFunctionKeySelected">Whether the shortcut's function key is marked as used.</param>
		private void SetFunctionKeyAvailability(bool isCurrentFunctionKeySelected)
		{
			// Stays null for a category, or when the shortcut's key ("None" for no key) has no
			// matching KeyName in KeyCollection; then nothing changes.
			FunctionKey key = null;
			// Gets the function key for the proper ShortcutItem.
			if (IsComponent)
			{
				key = KeyCollection.FirstOrDefault(k => k.KeyName == Component.FunctionKey);
			}
			else if (IsTab)
			{
				key = KeyCollection.FirstOrDefault(k => k.KeyName == Tab.FunctionKey);
			}
			// Null checking.
			if (key != null)
			{
				key.Used = isCurrentFunctionKeySelected;
			}
		}
		/// <summary>
		/// Saves all common properties in the ShortcutItem for population.
		/// </summary>
		/// <param name="shortcut">Shortcut to initialize.</param>
		private void InitShortcutItemData(ShortcutItem shortcut)
		{
			DisplayText = shortcut.DisplayText;
			ShortcutTooltip = shortcut.Tooltip;
			ShortcutForeground = shortcut.Foreground;
			ShortcutBackground = shortcut.Background;
			ShowInRightClickMenu = shortcut.ShowInRightClickMenu;
			ShowInToolbar = shortcut.ShowInToolbar;
		}
		/// <summary>
		/// Saves all common properties in the ShortcutItem.
		/// </summary>
		/// <param name="shortcut">Shortcut to save.</param>
		private void SaveShortcutItemData(ShortcutItem shortcut)
		{
			shortcut.DisplayText = DisplayText;
			shortcut.Tooltip = ShortcutTooltip;
			shortcut.Foreground = ShortcutForeground;
			shortcut.Background = ShortcutBackground;
			shortcut.ShowInRightClickMenu = ShowInRightClickMenu;
			shortcut.ShowInToolbar = ShowInToolbar;
		}

		#region Events
		private void OnOk(object sender, RoutedEventArgs e)
		{
			// The branch order matters: IsComponent and IsTab carry extra fields, and anything
			// else is treated as a category.
			if (IsComponent)
			{
				Component.FunctionKey = FunctionKey;
				Component.ButtonText = ButtonText;
				Component.LaunchOutsideBelrevo = LaunchOutsideBelrevo;
				Component.LaunchNewInstance = LaunchNewInstance;
				// Save all ComponentItem properties.
				SaveShortcutItemData(Component);
			}
			else if (IsTab)
			{
				Tab.FunctionKey = FunctionKey;
				Tab.ButtonText = ButtonText;

				SaveShortcutItemData(Tab);
			}
			else
			{
				// Save all ShortcutItem properties.
				SaveShortcutItemData(Category);
			}
			// Setting DialogResult closes the modal dialog, so no explicit Close is needed here.
			DialogResult = true;
		}
		private void OnCancel(object sender, RoutedEventArgs e)
		{
			// Restores the Used mark cleared in the constructor, because the shortcut keeps its
			// old key on cancel. OK does not restore it, so the caller must update key usage
			// itself.
			if (!IsCategory)
			{
				SetFunctionKeyAvailability(true);
			}
			// Do not save any changes.
			DialogResult = false;
			Close();
		}
		#endregion
	}
}
