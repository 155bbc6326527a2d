/*
 * Expands a templated menu when its button named "TriggerButton" is clicked. IsExpanded is only
 * ever set to true here, so collapsing has to happen elsewhere, for example through a binding in
 * the template.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;

namespace BelreVo.SDM.WPF.Controls.General;

public class ButtonMenu : Control
{
	public static readonly DependencyProperty IsExpandedProperty = DependencyProperty.Register("IsExpanded", typeof(bool), typeof(ButtonMenu), new PropertyMetadata(false));

	public bool IsExpanded
	{
		get
		{
			return (bool)GetValue(IsExpandedProperty);
		}
		set
		{
			SetValue(IsExpandedProperty, value);
		}
	}

	public ButtonMenu()
	{
		// Registered as a class-level handler, so Click events bubbling up from any button inside
		// the template reach it.
		AddHandler(System.Windows.Controls.Primitives.ButtonBase.ClickEvent, new RoutedEventHandler(OnButtonClicked));
	}

	private void OnButtonClicked(object sender, RoutedEventArgs routedEventArgs)
	{
		ButtonBase buttonBase = routedEventArgs.OriginalSource as ButtonBase;
		// Clicks from other buttons are ignored, and so is a trigger whose name differs even in
		// case.
		if (buttonBase != null && buttonBase.Name == "TriggerButton")
		{
			IsExpanded = true;
		}
	}
}
