/*
 * Holds navigation settings and tooltip texts for the control's template to bind to. There is no
 * logic of its own: the previous, next and send actions are wired elsewhere.
 */
using System.Windows;
using System.Windows.Controls;

namespace BelreVo.SDM.WPF.Controls;

public class SectionNavigationBar : Control
{
	/// <summary>
	/// Navigation is on by default, so a bar that never sets this flag shows it as supported.
	/// </summary>
	public static readonly DependencyProperty ShouldSupportNavigationProperty = DependencyProperty.Register("ShouldSupportNavigation", typeof(bool), typeof(SectionNavigationBar), new PropertyMetadata(true));

	/// <summary>
	/// The tooltip texts default to null, so a template showing them has nothing to display until
	/// they are set.
	/// </summary>
	public static readonly DependencyProperty NavigatePrevTooltipProperty = DependencyProperty.Register("NavigatePrevTooltip", typeof(string), typeof(SectionNavigationBar), new PropertyMetadata(null));

	public static readonly DependencyProperty NavigateNextTooltipProperty = DependencyProperty.Register("NavigateNextTooltip", typeof(string), typeof(SectionNavigationBar), new PropertyMetadata(null));

	public static readonly DependencyProperty SendTooltipProperty = DependencyProperty.Register("SendTooltip", typeof(string), typeof(SectionNavigationBar), new PropertyMetadata(null));

	public bool ShouldSupportNavigation
	{
		get
		{
			return (bool)GetValue(ShouldSupportNavigationProperty);
		}
		set
		{
			SetValue(ShouldSupportNavigationProperty, value);
		}
	}

	public string NavigatePrevTooltip
	{
		get
		{
			return (string)GetValue(NavigatePrevTooltipProperty);
		}
		set
		{
			SetValue(NavigatePrevTooltipProperty, value);
		}
	}

	public string NavigateNextTooltip
	{
		get
		{
			return (string)GetValue(NavigateNextTooltipProperty);
		}
		set
		{
			SetValue(NavigateNextTooltipProperty, value);
		}
	}

	public string SendTooltip
	{
		get
		{
			return (string)GetValue(SendTooltipProperty);
		}
		set
		{
			SetValue(SendTooltipProperty, value);
		}
	}
}
