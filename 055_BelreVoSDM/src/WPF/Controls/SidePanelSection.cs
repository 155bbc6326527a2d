/*
 * Holds the hotkey text, name, active flag, icon and header tooltip of one side panel section for
 * its template to show. There is no behaviour of its own: IsActive is set from outside, not
 * changed by this control.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Imaging;

namespace BelreVo.SDM.WPF.Controls;

public class SidePanelSection : Control
{
	public static readonly DependencyProperty HotkeyProperty = DependencyProperty.Register("Hotkey", typeof(string), typeof(SidePanelSection), new PropertyMetadata(null));

	public static readonly DependencyProperty SectionNameProperty = DependencyProperty.Register("SectionName", typeof(string), typeof(SidePanelSection), new PropertyMetadata(null));

	/// <summary>
	/// Defaults to false, so a section counts as inactive until something sets it.
	/// </summary>
	public static readonly DependencyProperty IsActiveProperty = DependencyProperty.Register("IsActive", typeof(bool), typeof(SidePanelSection), new PropertyMetadata(false));

	/// <summary>
	/// Typed as BitmapImage, unlike the ImageSource icon on SidePanelExpander, so other image
	/// source kinds are rejected here.
	/// </summary>
	public static readonly DependencyProperty IconProperty = DependencyProperty.Register("Icon", typeof(BitmapImage), typeof(SidePanelSection), new PropertyMetadata(null));

	/// <summary>
	/// Null until set, as are Hotkey and SectionName.
	/// </summary>
	public static readonly DependencyProperty HeaderTooltipProperty = DependencyProperty.Register("HeaderTooltip", typeof(string), typeof(SidePanelSection), new PropertyMetadata(null));

	public string Hotkey
	{
		get
		{
			return (string)GetValue(HotkeyProperty);
		}
		set
		{
			SetValue(HotkeyProperty, value);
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

	public string SectionName
	{
		get
		{
			return (string)GetValue(SectionNameProperty);
		}
		set
		{
			SetValue(SectionNameProperty, value);
		}
	}

	public bool IsActive
	{
		get
		{
			return (bool)GetValue(IsActiveProperty);
		}
		set
		{
			SetValue(IsActiveProperty, value);
		}
	}

	public BitmapImage Icon
	{
		get
		{
			return (BitmapImage)GetValue(IconProperty);
		}
		set
		{
			SetValue(IconProperty, value);
		}
	}
}
