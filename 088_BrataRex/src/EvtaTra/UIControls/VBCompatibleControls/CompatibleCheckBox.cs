using System.Windows;
using System.Windows.Controls;

namespace EvtaTra.UIControls.VBCompatibleControls
{
	/// <summary>
	/// This is a version of <see cref="CheckBox"/> used to make converting code from RalroMex VSTO to .NET easier.
	/// </summary>
	public class CompatibleCheckBox : CheckBox
	{
		/// <summary>
		/// The control's part in its form, as the window's XAML names it: Caption, Value or Action.
		/// </summary>
		public string DMRole { get; set; }

		/// <summary>
		/// The owner type given is CompatibleRadioButton, not this class.
		/// </summary>
		public static readonly RoutedEvent ChangedEvent = EventManager.RegisterRoutedEvent(
			"Changed",
			RoutingStrategy.Bubble,
			typeof (RoutedEventHandler),
			typeof (CompatibleRadioButton));

		/// <summary>
		/// Value property emulation
		/// </summary>
		public bool Value
		{
			get
			{
				// The indeterminate (null) state reads as false.
				return IsChecked.GetValueOrDefault();
			}
			set
			{
				IsChecked = value;
			}
		}

		/// <summary>
		/// The type that <see cref="Value"/> is read as by the converted forms (Boolean).
		/// </summary>
		public System.Type ValueType
		{
			get;
			set;
		}

		/// <summary>
		/// Enabled property emulation
		/// </summary>
		public new bool Enabled
		{
			get { return IsEnabled; }
			set { IsEnabled = value; }
		}

		new public string Caption
		{
			get { return Content.SafeToString(); }
			set { Content = value; }
		}

		/// <summary>
		/// Visible property emulation
		/// </summary>
		public bool Visible
		{
			get { return Visibility == Visibility.Visible; }
			// Collapsed frees the layout space, unlike CompatibleButton and CompatibleComboBox,
			// which use Hidden.
			set { Visibility = value ? Visibility.Visible : Visibility.Collapsed;}
		}

		public event RoutedEventHandler Changed
		{
			add { AddHandler(ChangedEvent, value); }
			remove { RemoveHandler(ChangedEvent, value); }
		}

		public int HelpContextID
		{
			get;
			set;
		}

		/// <summary>
		/// Copy of the ToolTip property, used by some legacy code.
		/// </summary>
		public string ControlTipText
		{
			get
			{
				return ToolTip.SafeToString();
			}
			set
			{
				ToolTip = value;
			}
		}

		protected override void OnChecked(RoutedEventArgs e)
		{
			base.OnChecked(e);
			// Changed is raised for both check and uncheck, after the base events.
			RaiseEvent(new RoutedEventArgs(ChangedEvent, this));
		}

		protected override void OnUnchecked(RoutedEventArgs e)
		{
			base.OnUnchecked(e);
			RaiseEvent(new RoutedEventArgs(ChangedEvent, this));
		}
	}
}
