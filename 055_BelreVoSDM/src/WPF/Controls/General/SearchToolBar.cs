/*
 * Shows or collapses the toolbar according to ShouldShowSearchSection.
 */
using System.Windows;
using System.Windows.Controls;

namespace BelreVo.SDM.WPF.Controls.General;

public class SearchToolBar : Control
{
	public static readonly DependencyProperty ShouldShowSearchSectionProperty = DependencyProperty.Register("ShouldShowSearchSection", typeof(bool), typeof(SearchToolBar), new PropertyMetadata(false));

	public bool ShouldShowSearchSection
	{
		get
		{
			return (bool)GetValue(ShouldShowSearchSectionProperty);
		}
		set
		{
			SetValue(ShouldShowSearchSectionProperty, value);
		}
	}

	protected override void OnPropertyChanged(DependencyPropertyChangedEventArgs e)
	{
		base.OnPropertyChanged(e);
		if (e.Property == ShouldShowSearchSectionProperty)
		{
			// Collapsed, not Hidden, so the toolbar takes no layout space. This runs only on a
			// change. With the default false, the control keeps its default Visible state until
			// the flag is set true and then false again.
			base.Visibility = ((!ShouldShowSearchToolBar()) ? Visibility.Collapsed : Visibility.Visible);
		}
	}

	private bool ShouldShowSearchToolBar()
	{
		return ShouldShowSearchSection;
	}
}
