using System;
using System.Diagnostics.CodeAnalysis;
using System.Windows;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Controls;
using BelreVo.TaskPane.Panes.Detail.ViewModels;
using BelreVo.Utilities.Office;

namespace BelreVo.TaskPane.Panes.Detail.Controls
{
    public partial class LinkedSlideControl : RegionManagerControlBase, IContextChangedHandler
    {
        /// <summary>
        /// Only a PowerPoint action id is used here; this control is not tied to Word.
        /// </summary>
        private const string ShowLinkedSlidesWizard = "RalroMexPowerPoint.LinkedSlides";

        public LinkedSlideControl()
        {
            this.InitializeComponent();
            // The view model becomes the DataContext, so bindings resolve as soon as the control
            // is built.
            this.LinkedSlideInformation = new LinkedSlideViewModel();
        }

        /// <summary>
        /// Gets or sets the linked slide view model.
        /// </summary>
        private LinkedSlideViewModel LinkedSlideInformation
        {
            get
            {
                return this.DataContext as LinkedSlideViewModel;
            }

            set
            {
                this.DataContext = value;
            }
        }

        /// <summary>
        /// Checks for new contexts and refreshes the linked slide data if the correct context was chosen
        /// </summary>
        /// <param name="contextManager">The context manager.</param>
        /// <param name="eventArgs">The event arguments.</param>
        private void RefreshOnNewContext(ContextManagerBase contextManager, SelectionChangedEventArgs eventArgs)
        {
            // Unlike the linked item control, the whole event args go to the view model and no
            // selected object type is checked here.
            if (contextManager.CurrentSelectionContext == ContextSelectionType.LinkedSlide)
            {
                // The data is refreshed before the control is loaded, so the old slide's details
                // are never shown.
                this.LinkedSlideInformation.Refresh(eventArgs);
                this.LoadControl();
                TPLogger.LogSidebarEvent("DetailDisplayLinkedSlide");
            }
            else
            {
                this.UnloadControl();
            }
        }
      

        /// <summary>
        /// Registers this control for the appropriate events.
        /// </summary>
        /// <param name="contextManager">The context manager.</param>
        public void Register(ContextManagerBase contextManager)
        {
            // Unlike LinkedItemControl, this control subscribes to the context manager itself, so
            // Unregister must be called to stop updates.
            contextManager.RegisterContextHandler(this);
        }

        /// <summary>
        /// Unregisters this control for the appropriate events.
        /// </summary>
        /// <param name="contextManager">The context manager.</param>
        public void Unregister(ContextManagerBase contextManager)
        {
            contextManager.UnregisterContextHandler(this);
        }

        /// <summary>
        /// Handles context changes sent by the context manager.
        /// </summary>
        /// <param name="contextManager">The context manager that orchestrated the change.</param>
        /// <param name="e">Event args that describe what changed. </param>
        [SuppressMessage("Microsoft.Reliability", "CA2007:DoNotDirectlyAwaitATask")]
        public void HandleContextChanged(ContextManagerBase contextManager, SelectionChangedEventArgs e)
        {
            // Errors are logged, not rethrown, so a failing refresh does not disturb other context
            // handlers.
            try
            {
                this.RefreshOnNewContext(contextManager, e);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Opens the linked slides wizard through the COI when the button is clicked
        /// </summary>
        /// <param name="sender">The source</param>
        /// <param name="e">Event args</param>
        private void ButtonBase_OnClick(object sender, RoutedEventArgs e)
        {
            Coi.ExecuteCoiAction(ShowLinkedSlidesWizard);
        }
    }
}
