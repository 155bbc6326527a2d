/*
 * Lets a button inside a tree item be activated from the keyboard while focus stays on the item
 * itself. The button listens to its parent TreeViewItem's PreviewKeyDown and invokes itself
 * through its automation peer on Space or Return.
 */
using System;
using System.Windows.Automation.Peers;
using System.Windows.Automation.Provider;
using System.Windows.Controls;
using System.Windows.Input;

namespace BelreVo.TaskPane.Lib.Controls
{

    public class TreeViewNoFocusButton : Button
    {
        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();
            // Removing before adding keeps exactly one subscription when the template is applied
            // again, and removing a handler that was never added is harmless.
            this.DetachEvent();
            this.AttachEvent();
        }

        private void OnPreviewKeyDown(object sender, KeyEventArgs e)
        {
            try
            {
                if (e.Key != Key.Space && e.Key != Key.Return) { return; }
                // The sender is the parent TreeViewItem, so this fires only when that item itself
                // holds focus, not when a key comes from a nested element.
                if (!ReferenceEquals(e.OriginalSource, sender)) { return; }

                ButtonAutomationPeer peer = new ButtonAutomationPeer(this);
                IInvokeProvider invokeProvider = peer.GetPattern(PatternInterface.Invoke) as IInvokeProvider;
                if (invokeProvider == null) { return; }

                // Invoking through the automation peer raises the button's normal click behaviour,
                // and marking the event handled stops the tree from also acting on the key.
                invokeProvider.Invoke();
                e.Handled = true;
            }
            catch (Exception ex) { TPLogger.Error(ex); }
        }

        private void DetachEvent()
        {
            try
            {
                TreeViewItem parentItem = SidebarUtilities.FindParent<TreeViewItem>(this);
                if (parentItem != null)
                {
                    parentItem.PreviewKeyDown -= this.OnPreviewKeyDown;
                }
            }
            catch (Exception ex) { TPLogger.Error(ex); }
        }

        private void AttachEvent()
        {
            try
            {
                TreeViewItem parentItem = SidebarUtilities.FindParent<TreeViewItem>(this);
                if (parentItem != null)
                {
                    parentItem.PreviewKeyDown += this.OnPreviewKeyDown;
                }
            }
            catch (Exception ex) { TPLogger.Error(ex); }
        }
    }
}
