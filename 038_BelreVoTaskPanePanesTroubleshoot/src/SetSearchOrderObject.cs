/*
 * Holds the single SearchOption dependency property that SetSearchOrderControl binds its
 * search-order choice to.
 */
using System.Windows;

namespace BelreVo.TaskPane.Panes.Troubleshooting
{
    public class SetSearchOrderObject : DependencyObject
    {
        public SidebarSearchOrderSettings  SearchOption
        {
            get { return (SidebarSearchOrderSettings)GetValue(SearchOptionProperty); }
            set { SetValue(SearchOptionProperty, value); }
        }

        /// <summary>
        /// The registered name must equal the CLR property name for bindings to resolve, and a
        /// fresh object reads ColumnWise until it is set.
        /// </summary>
        private static readonly DependencyProperty SearchOptionProperty =
            DependencyProperty.Register("SearchOption", typeof(SidebarSearchOrderSettings), typeof(SetSearchOrderObject), new PropertyMetadata(SidebarSearchOrderSettings.ColumnWise));
    }
}
