/*
 * Collapses the side panel to a narrow toggle strip when IsOn turns false and restores it when
 * IsOn turns true. It remembers the width from before collapsing. Drags from a ResizingThumb
 * inside the panel change its width within MinWidth and MaxWidth.
 */
using System.Windows;
using System.Windows.Controls;
using BelreVo.SDM.WPF.Controls.General;

namespace BelreVo.SDM.WPF.Controls.SidePanel;

public class SdmSidePanel : Control
{
	/// <summary>
	/// The collapsed width, used as both Width and MinWidth while the panel is off.
	/// </summary>
	public static readonly DependencyProperty ToggleButtonWidthProperty = DependencyProperty.Register("ToggleButtonWidth", typeof(double), typeof(SdmSidePanel), new PropertyMetadata(10.0));

	/// <summary>
	/// Used as MinWidth while the panel is on, and as its width the first time it is switched on.
	/// </summary>
	public static readonly DependencyProperty InitialMinWidthProperty = DependencyProperty.Register("InitialMinWidth", typeof(double), typeof(SdmSidePanel), new PropertyMetadata(280.0));

	public static readonly DependencyProperty IsOnProperty = DependencyProperty.Register("IsOn", typeof(bool), typeof(SdmSidePanel), new PropertyMetadata(false));

	/// <summary>
	/// Zero until the first collapse, which tells the panel that no width has been recorded yet.
	/// </summary>
	private double _lastActiveWidth;

	public double InitialMinWidth
	{
		get
		{
			return (double)GetValue(InitialMinWidthProperty);
		}
		set
		{
			SetValue(InitialMinWidthProperty, value);
		}
	}

	public double ToggleButtonWidth
	{
		get
		{
			return (double)GetValue(ToggleButtonWidthProperty);
		}
		set
		{
			SetValue(ToggleButtonWidthProperty, value);
		}
	}

	public bool IsOn
	{
		get
		{
			return (bool)GetValue(IsOnProperty);
		}
		set
		{
			SetValue(IsOnProperty, value);
		}
	}

	public SdmSidePanel()
	{
		AddHandler(ResizingThumb.ResizeHorizontalDragEvent, new ResizeHorizontalDragEventHandler(OnResizingThumbDragged));
	}

	protected override void OnPropertyChanged(DependencyPropertyChangedEventArgs e)
	{
		base.OnPropertyChanged(e);
		if (e.Property == IsOnProperty)
		{
			// Worked example with the defaults: switching on the first time gives Width 280. If
			// the user widens it to 350 and switches off, 350 is stored and the panel shrinks to
			// 10. Switching on again restores 350 with a MinWidth of 280.
			if (IsOn)
			{
				base.MinWidth = InitialMinWidth;
				base.Width = ((_lastActiveWidth <= 0.0) ? InitialMinWidth : _lastActiveWidth);
				return;
			}
			// The width is stored before shrinking, because shrinking overwrites it.
			_lastActiveWidth = base.Width;
			base.MinWidth = ToggleButtonWidth;
			base.Width = ToggleButtonWidth;
		}
	}

	private void OnResizingThumbDragged(object sender, ResizeHorizontalDragEventArgs args)
	{
		// The event's DeltaY is used as the horizontal change. The result is clamped to the
		// limits. For example, Width 300, MinWidth 280 and DeltaY -50 give 280, not 250.
		if (base.Width + args.DeltaY < base.MinWidth)
		{
			base.Width = base.MinWidth;
		}
		else if (base.Width + args.DeltaY > base.MaxWidth)
		{
			base.Width = base.MaxWidth;
		}
		else
		{
			base.Width += args.DeltaY;
		}
	}
}
