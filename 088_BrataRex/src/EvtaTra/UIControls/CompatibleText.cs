using System.Windows.Controls;
using Microsoft.VisualBasic.CompilerServices;

namespace EvtaTra.UIControls
{
	/// <summary>
	/// The text of a compatible control, read the same way whatever the control: a text box's or
	/// combo box's text, a text block's text, another control's content. A standard module, so
	/// Visual Basic callers name its function at the namespace (EvtaTra.UIControls.GetCompatibleText).
	/// </summary>
	[StandardModule]
	public static class CompatibleText
	{
		public static string GetCompatibleText(object control)
		{
			switch (control)
			{
				case TextBox textBox: return textBox.Text;
				case ComboBox comboBox: return comboBox.Text;
				case TextBlock textBlock: return textBlock.Text;
				case ContentControl contentControl: return contentControl.Content?.ToString() ?? "";
				default: return control?.ToString() ?? "";
			}
		}
	}
}
