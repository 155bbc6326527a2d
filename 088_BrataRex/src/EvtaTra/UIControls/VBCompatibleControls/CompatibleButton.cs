using System.Windows;

namespace EvtaTra.UIControls.VBCompatibleControls
{
	/// <summary>
	/// This is a version of <see cref="T:System.Windows.Controls.Button"/> used to make converting code from RalroMex VB/VSTO to C#/WPF easier.
	/// </summary>
	public class CompatibleButton : System.Windows.Controls.Button
	{
		/// <summary>
		/// The control's part in its form, as the window's XAML names it: Caption, Value or Action.
		/// </summary>
		public string DMRole { get; set; }

		/// <summary>
		/// Caption Property emulation.
		/// </summary>
		public string Caption
		{
			// Content may hold a non-string; the getter returns its text form.
			get { return Content.SafeToString(); }
			set { Content = value; }
		}

		/// <summary>
		/// Enabled property emulation
		/// </summary>
		public new bool Enabled
		{
			get { return IsEnabled; }
			set { IsEnabled = value; }
		}

		/// <summary>
		/// Visible Property emulation
		/// </summary>
		public new bool Visible
		{
			get { return IsVisible; }
			// Hidden, not Collapsed, so the button keeps its layout space; the getter reports
			// IsVisible, which is also false when an ancestor is hidden.
			set { Visibility = value ? Visibility.Visible : Visibility.Hidden; }
		}

		public int HelpContextId
		{
			get;
			set;
		}

		/// <summary>
		/// SetFocus method emulation
		/// </summary>
		public void SetFocus()
		{
			Focus();
		}
	}
}
