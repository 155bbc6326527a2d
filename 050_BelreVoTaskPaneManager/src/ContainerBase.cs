using System;
using BelreVo.TaskPane.Lib;

namespace BelreVo.TaskPane.Manager
{
    /// <summary>
    /// Implements a container base class
    /// </summary>
    public abstract class ContainerBase : IDisposable
    {
        /// <summary>
        /// Gets or sets the panes control
        /// </summary>
        public PanesControl PanesControl { get; set; }

        /// <summary>
        /// Initializes a new instance of the ContainerBase class
        /// </summary>
        /// <param name="panesControl">Panes control</param>
        public ContainerBase(PanesControl panesControl)
        {
            PanesControl = panesControl;
        }

        /// <summary>
        /// Occurs when sidebar surface has become activated
        /// </summary>
        public event EventHandler Activated;

        /// <summary>
        /// Occurs when sidebar surface has become deactivated
        /// </summary>
        public event EventHandler Deactivated;

        /// <summary>
        /// Occurs when sidebar surface has changed visibility
        /// </summary>
        public event EventHandler<VisibilityChangedEventArgs> VisibilityChanged;

        /// <summary>
        /// Loads the container
        /// </summary>
        public abstract void Load();

        /// <summary>
        /// Reparents the sidebar surface to the current window
        /// </summary>
        /// <param name="newWindowTitle">Window title</param>
        public abstract void ReparentToCurrentWindow(string newWindowTitle);

        /// <summary>
        /// Reverts the sidebar surface to its original state
        /// </summary>
        public virtual void RestoreDefaultTabs()
        {
            try
            {
                PanesControl.AllPanes?.RestoreDefaultTabOrder();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Toggles the ability to drag-and-drop tabs for the sidebar surface
        /// </summary>
        /// <param name="allowDragAndDrop">Allow drag-and-drop</param>
        public void ToggleAllowDragAndDropTabs(bool allowDragAndDrop)
        {
            try
            {
                PanesControl.AllPanes.AllowDragAndDrop = allowDragAndDrop;
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        /// <summary>
        /// Selects a pane by its identifier
        /// </summary>
        /// <param name="id">Identifier</param>
        /// <param name="shouldActivate">Activate</param>
        /// <returns>Whether the operation was successful</returns>
        public virtual bool SelectPaneById(string id, bool shouldActivate)
        {
            // Showing the sidebar comes first so a pane is never selected while it is hidden.
            Visible = true;

            // direct selection
            if (PanesControl.AllPanes != null)
            {
                // With panes already loaded the selection is direct, and shouldActivate is not
                // applied on this path.
                return PanesControl.AllPanes.SelectPaneById(id);
            }

            System.Windows.Threading.DispatcherOperationCallback operation = (object o) =>
            {
                try
                {
                    // try once the control is loaded
                    if (PanesControl.AllPanes != null)
                    {
                        var selected = PanesControl.AllPanes.SelectPaneById(id);
                        if (shouldActivate && selected)
                        {
                            PanesControl.AllPanes.Activate();
                        }
                        return selected;
                    }
                }
                catch (Exception e)
                {
                    TPLogger.Error(e);
                }
                return false;
            };
            // Runs at Background priority so loading can finish first; a failure or still-missing
            // panes returns false.
            return (bool)PanesControl.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background, operation, null);
        }

        /// <summary>
        /// Determines if a pane is selected
        /// </summary>
        /// <param name="id">Indentifier</param>
        /// <returns>Whether the pane is selected</returns>
        public virtual bool IsPaneSelected(string id)
        {
            // Null-safe, unlike PaneExists and the selection methods, which throw if AllPanes is
            // null.
            return PanesControl != null && PanesControl.AllPanes != null && PanesControl.AllPanes.IsPaneSelected(id);
        }

        /// <summary>
        /// Determines if the pane exists on the sidebar
        /// </summary>
        /// <param name="id">Identifier</param>
        /// <returns>Whether the pane exists</returns>
        public virtual bool PaneExists(string id)
        { 
            return PanesControl.AllPanes.PaneExists(id);
        }

        /// <summary>
        /// Switches the sidebar pane to the next pane
        /// </summary>
        /// <returns>Whether the pane was switched</returns>
        public virtual bool SelectNextPane()
        {
            return PanesControl.AllPanes.SelectNext();
        }

        /// <summary>
        /// Switches the sidebar pane to the previous pane
        /// </summary>
        /// <returns>Whether the pane was switched</returns>
        public virtual bool SelectPreviousPane()
        {
            return PanesControl.AllPanes.SelectPrevious();
        }

        /// <summary>
        /// Releases the resources used on the container
        /// </summary>
        public virtual void Dispose()
        {
            // Disposing the container also disposes the panes control it was given.
            PanesControl.Dispose();
        }

        /// <summary>
        /// Raises the Activation event
        /// </summary>
        protected void OnActivation()
        {
            if (Activated != null)
            {
                Activated(this, EventArgs.Empty);
            }
        }

        /// <summary>
        /// Raises the Deactivation event
        /// </summary>
        protected void OnDeactivation()
        {
            if (Deactivated != null)
            {
                Deactivated(this, EventArgs.Empty);
            }
        }

        /// <summary>
        /// Raises the VisibilityChanged event
        /// </summary>
        /// <param name="visible">Visibility</param>
        protected void DoVisibilityChange(bool visible)
        {
            if (VisibilityChanged != null)
            {
                VisibilityChanged(this, new VisibilityChangedEventArgs(visible));
            }
        }

        #region Pane management methods
        /// <summary>
        /// Toggles the visibility of a pane
        /// </summary>
        /// <param name="paneId">Pane identifier</param>
        public void TogglePaneVisibility(string paneId)
        {
            PanesControl.AllPanes.TogglePaneVisibility(paneId);
        }

        public abstract bool ShouldBeVisible { get; }
        public abstract bool Visible { get; set; }
        public abstract bool Docked { get; set; }
        public abstract void TakeFocus();
        public abstract bool HasFocus();

        /// <summary>
        /// An empty string stands for no panes loaded yet.
        /// </summary>
        public string SelectedPaneId => (PanesControl.AllPanes == null) ? "" : PanesControl.AllPanes.SelectedPaneId;
        public abstract void RevertToDefaults();

        public abstract void SetDockedWidth(string width);
        #endregion
    }
}
