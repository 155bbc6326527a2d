/*
 * A Chrome-style tab panel that swaps in a custom add-tab button with a fixed size and an optional
 * application style. After its first successful render, it lets the main window be dragged by this
 * panel. Add-button hover is copied onto the button so its template can react. Add-button clicks
 * are forwarded to the create-tab command of the tab control's view model.
 */
using System.Windows;
using System.Windows.Media;
using ChromeTabs;
using EvtaTra.Utilities;
using BelreVo.SDM.WPF.Utilities;
using BelreVo.SDM.WPF.ViewModels.Specialized;

namespace BelreVo.SDM.WPF.Controls.General
{
    public class SdmTabItemPanel : ChromeTabPanel, BrataRex.IWindowDragMovingControl
    {
        /// <summary>
        /// Defaults to true and belongs to the drag-moving interface this panel implements.
        /// </summary>
        public bool IsDragMovingEnabled { get; set; } = true;

        private WindowDragMovingHelper _draggingHelper;

        public SdmTabItemPanel()
        {
            AddButton = new AddTabButton();
            // If no style with this key exists in application resources, the button keeps its
            // default look and construction still succeeds.
            var style = Application.Current.TryFindResource("Button_AddTabButton") as Style;
            if (style != null)
            {
                AddButton.Style = style;
            }

            // Fixes the add button at 30 by 30, whatever the style says.
            AddButtonSize = new Size(30, 30);
        }

        protected override void OnRender(DrawingContext dc)
        {
            base.OnRender(dc);

            // The helper is made lazily on render because the parent window can only be found once
            // the panel sits in the visual tree. If the lookup fails, the field stays null and the
            // next render tries again.
            if (_draggingHelper == null)
            {
                var window = this.TryFindParent<SdmMainWindow>();
                if (window == null)
                {
                    Logger.LogError("Failed to obtain parent window object");
                    return;
                }

                _draggingHelper = new WindowDragMovingHelper(this, window);
            }
        }

        protected override void OnAddButtonMouseOver(bool isMouseOver)
        {
            base.OnAddButtonMouseOver(isMouseOver);
            var addTabButton = AddButton as AddTabButton;
            if (addTabButton == null)
            {
                return;
            }
            // Copies the hover state onto the custom button; any other button type is left
            // unchanged.
            addTabButton.ExposedIsMouseOver = isMouseOver;
        }

        protected override void OnAddTabButtonClicked()
        {
            base.OnAddTabButtonClicked();
            // The tab control's DataContext must be the window view model; otherwise the click
            // only logs a warning and no tab is created.
            var viewModel = ParentTabControl.DataContext as SdmWindowViewModel;
            if (viewModel == null)
            {
                Logger.LogWarning("Failed to obtain master view model to create new document.");
                return;
            }
            viewModel.CreateNewTabCommand.Execute(null);
        }
    }
}
