/*
 * Opens and closes this button's tooltip whenever the bindable ExposedIsMouseOver flag changes, so
 * a style or template can drive the tooltip by setting that flag. ExposedIsPressed is registered
 * here, but nothing in this class reacts to it.
 */
using System.Windows;
using System.Windows.Controls;

namespace BelreVo.SDM.WPF.Controls.General;

public class AddTabButton : GlowButton
{
	public static readonly DependencyProperty ExposedIsMouseOverProperty = DependencyProperty.Register("ExposedIsMouseOver", typeof(bool), typeof(AddTabButton), new PropertyMetadata(false));

	public static readonly DependencyProperty ExposedIsPressedProperty = DependencyProperty.Register("ExposedIsPressed", typeof(bool), typeof(AddTabButton), new PropertyMetadata(false));

	public bool ExposedIsMouseOver
	{
		get
		{
			return (bool)GetValue(ExposedIsMouseOverProperty);
		}
		set
		{
			SetValue(ExposedIsMouseOverProperty, value);
		}
	}

	protected override void OnPropertyChanged(DependencyPropertyChangedEventArgs e)
	{
		base.OnPropertyChanged(e);
		if (e.Property.Equals(ExposedIsMouseOverProperty))
		{
			ToogleTooltip((bool)e.NewValue);
		}
	}

	/// <summary>
	/// Reuses the ToolTip object already assigned, or creates one with fixed text on the first
	/// call. A tooltip given as a plain string is not a ToolTip, so it is replaced.
	/// </summary>
	private void ToogleTooltip(bool on)
	{
		ToolTip toolTip = base.ToolTip as ToolTip;
		if (toolTip == null)
		{
			toolTip = new ToolTip
			{
				Content = "Add Tab (Ctrl + T)"
			};
			base.ToolTip = toolTip;
		}
		// In the designer the tooltip is still created but never opened.
		if (!System.ComponentModel.DesignerProperties.GetIsInDesignMode(this))
		{
			toolTip.IsOpen = on;
		}
	}
}
