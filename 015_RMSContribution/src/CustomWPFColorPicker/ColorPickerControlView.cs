using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace CustomWPFColorPicker
{
	/// <summary>
	/// The toolbar's colour button: it shows the current colour (as the text colour, or as the
	/// background colour of "A"), lets the user pick another, and raises ColorChanged when the pick
	/// is confirmed.
	/// </summary>
	public class ColorPickerControlView : UserControl
	{
		private readonly Button button = new Button { Content = "A", Padding = new Thickness(4, 0, 4, 0) };
		private Brush currentColor = Brushes.Black;
		private bool isForeground;

		public event EventHandler ColorChanged;

		public ColorPickerControlView()
		{
			button.Click += delegate { if (PickColor() == DialogResult.Ok && ColorChanged != null) ColorChanged(this, EventArgs.Empty); };
			Content = button;
			Show();
		}

		/// <summary>
		/// True for the text colour, false for the background colour.
		/// </summary>
		public bool IsForeground
		{
			get { return isForeground; }
			set { isForeground = value; Show(); }
		}

		public Brush CurrentColor
		{
			get { return currentColor; }
			set { currentColor = value; Show(); }
		}

		private DialogResult PickColor()
		{
			Color color = ((SolidColorBrush)CurrentColor).Color;
			using (System.Windows.Forms.ColorDialog dialog = new System.Windows.Forms.ColorDialog())
			{
				dialog.Color = System.Drawing.Color.FromArgb(color.R, color.G, color.B);
				if (dialog.ShowDialog() != System.Windows.Forms.DialogResult.OK)
				{
					return DialogResult.Cancel;
				}
				CurrentColor = new SolidColorBrush(Color.FromRgb(dialog.Color.R, dialog.Color.G, dialog.Color.B));
				return DialogResult.Ok;
			}
		}

		private void Show()
		{
			button.Foreground = isForeground ? currentColor : Brushes.Black;
			button.Background = isForeground ? Brushes.Transparent : currentColor;
		}
	}
}
