// Stand-in for ChromeTabs (a WPF tab strip in the style of a web browser's tabs), which no registry
// serves: the tab control, its items and its panel with the members the source document manager
// calls. Tabs are kept in the control's items; the selected tab's content is shown.
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;

namespace ChromeTabs
{
    /// <summary>One tab.</summary>
    public class ChromeTabItem : HeaderedContentControl
    {
    }

    /// <summary>The strip of tabs with its add button.</summary>
    public class ChromeTabPanel : Panel
    {
        /// <summary>The button that adds a tab.</summary>
        public ButtonBase AddButton { get; set; }

        public Size AddButtonSize { get; set; }

        /// <summary>The tab control the panel belongs to.</summary>
        public ChromeTabControl ParentTabControl => ItemsControl.GetItemsOwner(this) as ChromeTabControl;

        protected virtual void OnAddButtonMouseOver(bool isMouseOver)
        {
        }

        protected virtual void OnAddTabButtonClicked()
        {
        }
    }

    /// <summary>The tab control.</summary>
    public class ChromeTabControl : Selector
    {
        /// <summary>The content of the selected tab.</summary>
        public object SelectedContent { get; set; }

        /// <summary>Adds a tab, selected when <paramref name="select"/> is set.</summary>
        public void AddTab(ChromeTabItem item, bool select)
        {
            Items.Add(item);
            if (select)
            {
                ChangeSelectedItem(item);
            }
        }

        public void RemoveTab(ChromeTabItem item)
        {
            Items.Remove(item);
        }

        public void ChangeSelectedItem(ChromeTabItem item)
        {
            SelectedItem = item;
            SelectedContent = item?.Content;
            OnTabSelected(item);
        }

        protected virtual void OnTabSelected(ChromeTabItem item)
        {
        }
    }
}
