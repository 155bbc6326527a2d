/*
 * Shows a list of PowerPoint active objects and reports whether that list can be displayed. A
 * context manager calls the handler methods after `Register`. Collection and connection changes go
 * through `HandleContextChange`, which refills the view model and raises `CanDisplayContextList`
 * or `CannotDisplayContextList`. Plain selection changes only move the current item. Selections
 * made in the list travel the other way: the view model's `ContextChanged` becomes
 * `ContextSelected`, which `Register` connects to the manager's `OnBufferSelectionChanged`.
 * `IsDisplayed` keeps the last outcome, and `Activate` and the refresh logic read it.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using BelreVo.TaskPane.FuelService;
using BelreVo.Utilities.Office;
using BelreVo.Utilities.Office.PowerPoint;
using SelectionChangedEventArgs = BelreVo.Utilities.Office.SelectionChangedEventArgs;

namespace BelreVo.TaskPane.Lib.Controls
{
    public partial class PowerPointContextSelector 
        : UserControl, IContextSelector, IContextHandler, IContextChangedHandler, IContextConnectionChangedHandler
    {
        #region Constants
        #region DependencyProperties
        /// <summary>
        /// Defaults to true. Changes go through the callback to the view model's
        /// `SelectorHighlighter`.
        /// </summary>
        public static readonly DependencyProperty IsActiveFieldHighlightingEnabledProperty = DependencyProperty.Register(
            "IsActiveFieldHighlightingEnabled",
            typeof(bool),
            typeof(PowerPointContextSelector),
            new PropertyMetadata(true, IsActiveFieldHighlightingEnabledPropertyChangedCallback)
        );
        /// <summary>
        /// Defaults to true and has no callback. `RefreshOnNewContext` reads it, and while it is
        /// false the list keeps its contents and its last display state.
        /// </summary>
        public static readonly DependencyProperty IsRefreshingEnabledProperty = DependencyProperty.Register(
            "IsRefreshingEnabled",
            typeof(bool),
            typeof(PowerPointContextSelector),
            new PropertyMetadata(true)
        );
        #endregion
        #endregion

        /// <summary>
        /// Created in the constructor and also set as `DataContext`, so the bindings and this code
        /// share one instance.
        /// </summary>
        private PowerPoint.ContextSelectorViewModel _contextSelectorViewModel;

        #region Events

        /// <summary>
        /// Raised by `HandleContextChange` after a refresh finds something to show.
        /// `CannotDisplayContextList` is its counterpart.
        /// </summary>
        public event EventHandler CanDisplayContextList;

        public event EventHandler CannotDisplayContextList;

        /// <summary>
        /// Re-raised from the view model's `ContextChanged`. `Register` attaches the context
        /// manager's handler here.
        /// </summary>
        public event EventHandler<SelectionChangedEventArgs> ContextSelected;

        #endregion

        #region Public Properties

        public bool IsActiveFieldHighlightingEnabled
        {
            get { return (bool)GetValue(IsActiveFieldHighlightingEnabledProperty); }
            set { SetValue(IsActiveFieldHighlightingEnabledProperty, value); }
        }

        /// <summary>
        /// WPF does not call this for the default value. The highlighter keeps its own starting
        /// state until the property is actually set. Nothing happens if `DataContext` was replaced
        /// by something other than the selector view model.
        /// </summary>
        private static void IsActiveFieldHighlightingEnabledPropertyChangedCallback (DependencyObject obj, DependencyPropertyChangedEventArgs e)
        {
            PowerPointContextSelector contextSelector = obj as PowerPointContextSelector;
            if (contextSelector == null)
            {
                return;
            }

            PowerPoint.ContextSelectorViewModel viewModel = contextSelector.DataContext as PowerPoint.ContextSelectorViewModel;
            if (viewModel == null)
            {
                return;
            }

            bool newValue = (bool) e.NewValue;
            viewModel.SelectorHighlighter.IsActiveFieldHighlightingEnabled = newValue;
        }

        public bool IsRefreshingEnabled
        {
            get { return (bool)GetValue(IsRefreshingEnabledProperty); }
            set { SetValue(IsRefreshingEnabledProperty, value); }
        }

        #endregion

        public PowerPointContextSelector()
        {
            InitializeComponent();
            // Assigning `DataContext` here overrides any inherited context, so bindings in the
            // XAML resolve against this view model.
            _contextSelectorViewModel = new PowerPoint.ContextSelectorViewModel();
            DataContext = _contextSelectorViewModel;

            // Forwards list selections so `ContextSelected` fires with the view model's arguments.
            _contextSelectorViewModel.ContextChanged += (sender, args) => OnContextChanged(args);

            // After a resize, the current selection is scrolled back into view.
            ContextList.SizeChanged += ContextList_SizeChanged;
            // Assigns a static member, so every new selector sets it again for all instances.
            PowerPointActiveObjectSelectionFactory.DMPresLinkAssembly = Globals.PreslinkInstance;
        }

        #region Public Properties

        /// <summary>
        /// Outcome of the last refresh. When refreshing is disabled it is returned unchanged, and
        /// `Activate` checks it.
        /// </summary>
        public bool IsDisplayed
        {
            get;
            set;
        }

        #endregion

        #region Callbacks

        private void ContextList_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            EnsureVisible();
        }

        private void OnContextChanged(SelectionChangedEventArgs args)
        {
            if (ContextSelected != null)
            {
                ContextSelected(this, args);
            }
        }

        #endregion Callbacks

        #region Private Methods

        private void HandleContextChange(PowerPoint.PowerPointContextManager contextManager)
        {
            // Errors are logged rather than thrown back into the context manager's notification
            // loop.
            try
            {
                if (this.RefreshOnNewContext(contextManager))
                {
                    // Set before raising the event, so handlers see the new state.
                    IsDisplayed = true;
                    if (this.CanDisplayContextList != null)
                    {
                        this.CanDisplayContextList(this, EventArgs.Empty);
                    }
                }
                else
                {
                    IsDisplayed = false;
                    if (this.CannotDisplayContextList != null)
                    {
                        this.CannotDisplayContextList(this, EventArgs.Empty);
                    }
                }
            }
            catch(Exception e)
            {
                TPLogger.Error(e);
            }
        }

        /// <summary>
        /// Fills the list from the manager's latest active objects; whether the list can show.
        /// </summary>
        private bool RefreshOnNewContext(PowerPoint.PowerPointContextManager contextManager)
        {
            // With refreshing disabled, the previous outcome is returned and the matching event
            // fires again, without touching the list.
            if (!IsRefreshingEnabled)
                return IsDisplayed;
            // A null manager (for example a failed PowerPoint cast) or no recorded selection args
            // yields "cannot display".
            if (contextManager?.PreviousSelectionChangedArgs == null)
                return false;
            _contextSelectorViewModel.SetActiveObjectsAndCurrentSelection(contextManager.PreviousSelectionChangedArgs, null);
            return _contextSelectorViewModel.CanDisplayContextCollection;
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// Does nothing while the list is hidden. `Deactivate` always passes through.
        /// </summary>
        public void Activate()
        {
            if (IsDisplayed)
            {
                _contextSelectorViewModel.Activate();
            }
        }

        public void Deactivate()
        {
            _contextSelectorViewModel.Deactivate();
        }

        /// <summary>
        /// Removing before adding keeps repeated `Register` calls from subscribing the same handler
        /// twice. Removing a handler that is not attached does nothing.
        /// </summary>
        public void Register(ContextManagerBase contextManager)
        {
            contextManager.RegisterContextHandler(this);
            if (ContextSelected != null)
            {
                ContextSelected -= contextManager.OnBufferSelectionChanged;
            }
            ContextSelected += contextManager.OnBufferSelectionChanged;
        }

        public void Unregister(ContextManagerBase contextManager)
        {
            contextManager.UnregisterContextHandler(this);
            if (ContextSelected != null)
            {
                ContextSelected -= contextManager.OnBufferSelectionChanged;
            }
        }

        /// <summary>
        /// Non-PowerPoint managers become null through the `as` cast, which leads to "cannot
        /// display" unless refreshing is disabled.
        /// </summary>
        public void HandleConnectionStatusChanged(ContextManagerBase contextManager, ConnectionStatusChangedEventArgs e)
        {
            HandleContextChange(contextManager as PowerPoint.PowerPointContextManager);
        }

        /// <summary>
        /// Only moves the highlighted item and does not re-evaluate whether the list can show.
        /// Events with no `SelectionInfo` are ignored.
        /// </summary>
        public void HandleContextChanged(ContextManagerBase contextManager, SelectionChangedEventArgs e)
        {
            if (e.SelectionInfo == null)
            {
                return;
            }
            _contextSelectorViewModel.SetCurrentSelection(e.SelectionInfo.SelectedObject as IActiveObjectSelection);
        }

        public void HandleSelectionCollectionChanged(ContextManagerBase contextManager, ActiveObjectsSelectionChangedArgs e)
        {
            HandleContextChange(contextManager as PowerPoint.PowerPointContextManager);
        }

        /// <summary>
        /// Called on size changes. It does nothing when the view model has no current selection.
        /// </summary>
        private void EnsureVisible()
        {
            if (_contextSelectorViewModel.CurrentSelection != null)
            {
                ContextList.ScrollIntoView(_contextSelectorViewModel.CurrentSelection);
            }
        }

        #endregion
    }
}
