/*
 * A menu item whose layout is loaded from its XAML by InitializeComponent. It registers two
 * dependency properties so they can be set or bound from markup and styles: a maximum submenu
 * height that defaults to 400 and a drop-down colour string with its own fixed default.
 */
using System.Windows;
using System.Windows.Controls;

namespace BelreVo.TaskPane.Lib.Controls
{
	public partial class MenuItemCustom : MenuItem
	{
	    public double MaxSubmenuHeight
	    {
	        get { return (double)GetValue(MaxSubmenuHeightProperty); }
			set { SetValue(MaxSubmenuHeightProperty, value); }
		}

		public string MenuDropDownColor
		{
			get { return (string)GetValue(MenuDropDownColorProperty); }
			set { SetValue(MenuDropDownColorProperty, value); }
		}

        public static readonly DependencyProperty MaxSubmenuHeightProperty =
            DependencyProperty.Register(nameof(MaxSubmenuHeight), typeof (double), typeof (MenuItemCustom),
				new PropertyMetadata(400.00));

		public static readonly DependencyProperty MenuDropDownColorProperty =
			DependencyProperty.Register(nameof(MenuDropDownColor), typeof(string), typeof(MenuItemCustom),
				new PropertyMetadata("#323232"));

		public MenuItemCustom()
        {
            InitializeComponent();
        }
	}
}
