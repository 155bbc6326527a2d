/*
 * An Expander that adds an icon, a hot-key label and header tooltip settings for its template. It
 * also lets the keyboard open and close it: Right arrow expands it and Left arrow collapses it.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace BelreVo.SDM.WPF.Controls;

public class SidePanelExpander : Expander
{
	public static readonly DependencyProperty IconProperty = DependencyProperty.Register("Icon", typeof(ImageSource), typeof(SidePanelExpander), new PropertyMetadata(null));

	public static readonly DependencyProperty HotKeyStringProperty = DependencyProperty.Register("HotKeyString", typeof(string), typeof(SidePanelExpander), new PropertyMetadata(null));

	public static readonly DependencyProperty HeaderTooltipProperty = DependencyProperty.Register("HeaderTooltip", typeof(string), typeof(SidePanelExpander), new PropertyMetadata(null));

	/// <summary>
	/// Off by default, so any help tooltip in the template stays hidden unless this is set.
	/// </summary>
	public static readonly DependencyProperty ShouldShowHelpTooltipProperty = DependencyProperty.Register("ShouldShowHelpTooltip", typeof(bool), typeof(SidePanelExpander), new PropertyMetadata(false));

	public bool ShouldShowHelpTooltip
	{
		get
		{
			return (bool)GetValue(ShouldShowHelpTooltipProperty);
		}
		set
		{
			SetValue(ShouldShowHelpTooltipProperty, value);
		}
	}

	public ImageSource Icon
	{
		get
		{
			return (ImageSource)GetValue(IconProperty);
		}
		set
		{
			SetValue(IconProperty, value);
		}
	}

	public string HotKeyString
	{
		get
		{
			return (string)GetValue(HotKeyStringProperty);
		}
		set
		{
			SetValue(HotKeyStringProperty, value);
		}
	}

	public string HeaderTooltip
	{
		get
		{
			return (string)GetValue(HeaderTooltipProperty);
		}
		set
		{
			SetValue(HeaderTooltipProperty, value);
		}
	}

	/// <summary>
	/// The base handling runs first. A key is marked handled only when it actually changes the
	/// state, so Right on an expanded panel or Left on a collapsed one passes through for normal
	/// focus movement.
	/// </summary>
	protected override void OnKeyDown(System.Windows.Input.KeyEventArgs e)
	{
		base.OnKeyDown(e);
		if (e.Key == System.Windows.Input.Key.Right && !base.IsExpanded)
		{
			base.IsExpanded = true;
			e.Handled = true;
		}
		else if (e.Key == System.Windows.Input.Key.Left && base.IsExpanded)
		{
			base.IsExpanded = false;
			e.Handled = true;
		}
	}
}
