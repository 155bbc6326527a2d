using BelreVo.TaskPane.Lib;
using System;
using System.ComponentModel;

using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace BelreVo.TaskPane.Popout
{
    /// <summary>
    /// The PopoutExpander is a WPF Expander whose content can move into a floating window and back.
    /// </summary>
    public class PopoutExpander : Expander, INotifyPropertyChanged
    {
        #region Fields
        /// <summary>
        /// Declares the backing fields for IsPopped and ExpandedDummy and the dependency
        /// properties.
        /// </summary>
        bool _isPopped, _expandDummy;

        /// <summary>
        /// Registers the PopCommand and KeyName dependency properties.
        /// </summary>
        public static readonly DependencyProperty PopCommandProperty =
             DependencyProperty.Register("PopCommand",
                                          typeof(ICommand),
                                          typeof(PopoutExpander));

        public static readonly DependencyProperty KeyNameProperty =
            DependencyProperty.Register("KeyName",
                                        typeof(string),
                                        typeof(PopoutExpander));

        #endregion

        #region Event Sub Types

        public class PoppingInEventArgs : EventArgs
        {
            /// <summary>
            /// Carries whether the control being popped in will be enabled in the sidebar.
            /// </summary>
            public readonly bool WillBeEnabledInSidebar;
            public PoppingInEventArgs(bool willBeEnabledInSidebar)
            {
                WillBeEnabledInSidebar = willBeEnabledInSidebar;
            }
        }
        public class PoppingOutEventArgs : EventArgs
        {
            /// <summary>
            /// Carries the floating window manager that now holds the content.
            /// </summary>
            public readonly PopoutControlManager Container;
            public PoppingOutEventArgs(PopoutControlManager container)
            {
                Container = container;
            }
        }
        #endregion

        #region Properties

        /// <summary>
        /// Title is passed to the floating window as its caption.
        /// </summary>
        public string Title { get; set; }
        /// <summary>
        /// KeyName identifies this expander's state and delegates in PopoutManager.
        /// </summary>
        public string KeyName
        {
            get { return (string)GetValue(KeyNameProperty); }
            set { SetValue(KeyNameProperty, value); }
        }
        /// <summary>
        /// IsPopped raises PropertyChanged only when its value actually changes.
        /// </summary>
        public bool IsPopped
        {
            get { return _isPopped; }
            set
            {
                if (value == _isPopped) return;

                _isPopped = value;
                OnPropertyChanged("IsPopped");
            }
        }
        /// <summary>
        /// Every assignment toggles IsExpanded unless the expander is popped; the value assigned is
        /// stored but does not decide the toggle. Example: IsExpanded true, not popped, set
        /// ExpandedDummy to anything, and IsExpanded becomes false.
        /// </summary>
        public bool ExpandedDummy
        {
            get { return _expandDummy; }
            set
            {
                _expandDummy = value;
                if (IsPopped) return;
                IsExpanded = !IsExpanded;
            }
        }
        #endregion

        #region Events

        /// <summary>
        /// The empty delegate means PropertyChanged is never null, so OnPropertyChanged can invoke
        /// it without a check.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged = delegate { };
        public event EventHandler<PoppingOutEventArgs> PoppingOut;
        public event EventHandler<PoppingInEventArgs> PoppingIn;

        #endregion

        #region Event Firing

        private void OnPropertyChanged(string propertyName)
        {
            PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
        }
        private void FirePoppingInEvent(bool willBeEnabledInSidebar)
        {
            // The handler is copied to a local before the null check and the call.
            var handler = PoppingIn;
            if (handler == null) return;

            var evt = new PoppingInEventArgs(willBeEnabledInSidebar);
            handler(this, evt);
        }

        private void FirePoppingOutEvent(PopoutControlManager containingWindow)
        {
            try
            {
                var handler = PoppingOut;
                if (handler == null) return;
                handler(this, new PoppingOutEventArgs(containingWindow));
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        #endregion

        #region Behaviors
        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            try
            {
                // Unsubscribing makes this initialisation run once per instance, even if the
                // element is loaded again.
                Loaded -= OnLoaded;
                // The current IsPopped, false from the constructor, is the fallback when nothing
                // is stored for KeyName. The expander is then expanded exactly when it is not
                // popped.
                IsPopped = PopoutManager.GetStoredPoppedStateOrDefault(KeyName, IsPopped);
                IsExpanded = !IsPopped;
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }
        public static ICommand PopCommand { get; set; }
        /// <summary>
        /// There are three cases. Popped with Content present means the content is already back
        /// here, so only the state, the registry entry and the expand delegate are reset. Popped
        /// without content asks the manager to pop the window in. Not popped pops the content out.
        /// </summary>
        private static void PopCommand_Executed(object sender, ExecutedRoutedEventArgs e)
        {
            if (sender is PopoutExpander expander)
            {
                if (expander.IsPopped)
                {
                    if (expander.Content != null)
                    {
                        //We are transitioning the state from a popped out window to a control in the sidebar. 
                        //Don't pop the control back into the window as we are already popping it here.
                        expander.IsPopped = false;
                        expander.IsExpanded = true;

                        PopoutManager.SetRegSettingToPoppedIn(expander.KeyName);
                        PopoutManager.RemoveExpandDelegate( expander.KeyName);
                    }
                    else
                    {
                        expander.Popin();
                    }
                }
                else
                {
                    expander.Popout();
                }
            }
        }
        private static void PopCommand_CanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
        }

        static PopoutExpander()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(PopoutExpander),
                                                     new FrameworkPropertyMetadata(typeof(PopoutExpander)));
        }

        public PopoutExpander()
        {
            // Each construction replaces the static PopCommand with a new command and adds another
            // class-level binding for it.
            PopCommand = new RoutedUICommand("PopCommand", "PopCommand", typeof(PopoutExpander));
            var binding = new CommandBinding(PopCommand, PopCommand_Executed, PopCommand_CanExecute);
            CommandManager.RegisterClassCommandBinding(typeof(PopoutExpander), binding);
            // _isPopped is already false, so this assignment raises no notification.
            IsPopped = false;
            Loaded += OnLoaded;
        }

        public void StartPoppedOut()
        {
            Popout();
        }

        /// <summary>
        /// The content reference is taken before ClearContent nulls it. The pop-in delegate is
        /// registered before the flags change, and PoppingOut is raised last with the new window.
        /// </summary>
        private void Popout()
        {
            try
            {
                var contentObj = ControlContent;
                ClearContent();
                var container = PopoutManager.AddPopout(KeyName, contentObj, Title);
                PopoutManager.AddPopinDelegate(KeyName, PopInDelegate);
                IsExpanded = false;
                IsPopped = true;
                FirePoppingOutEvent(container);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// IsPopped is set false only after the manager call returns without throwing.
        /// </summary>
        public void Popin()
        {
            try
            {
                PopoutManager.PopInControl(KeyName, true);
                IsPopped = false;
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Pops the window in with the sidebar disabled. PopInDelegate then leaves the expander
        /// marked popped and registers ExpandDelegate.
        /// </summary>
        public void Close()
        {
            PopoutManager.PopInControl(KeyName, false);
        }

        public void ClearContent()
        {
            try
            {
                // The expander's DataContext is copied onto the detached content, so its bindings
                // still resolve once it is hosted elsewhere.
                var contentControl = Content as FrameworkElement;
                Content = null;

                //This gets a little messy - we're overriding the Content property and may also lose the DataContext
                //preserve it, if possible
                if (contentControl != null)
                {
                    contentControl.DataContext = DataContext;
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Runs when the floating window hands the control back. Example: isAvailable true gives
        /// not popped and expanded; false puts the content back but keeps it popped and collapsed
        /// until ExpandDelegate runs.
        /// </summary>
        private void PopInDelegate(FrameworkElement control, bool isAvailable)
        {
            try
            {
                FirePoppingInEvent(isAvailable);
                PopoutManager.RemovePopinDelegate( KeyName );
                IsPopped = !isAvailable;
                IsExpanded = isAvailable;
                Content = control;
                if (!isAvailable)
                    PopoutManager.AddExpandDelegate(KeyName, ExpandDelegate);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Marks the expander not popped and expanded; it is registered only when a control comes
        /// back unavailable.
        /// </summary>
        private void ExpandDelegate()
        {
            try
            {
                IsPopped = false;
                IsExpanded = true;
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }
        #endregion

        /// <summary>
        /// True when there is content, the expander is marked popped, and the manager holds no
        /// control under the content's type name. The check uses that type name, not KeyName.
        /// </summary>
        public bool IsPoppedAndNotInPopoutManager
        {
            get
            {
                return Content != null && IsPopped && !PopoutManager.ControlExists(Content.GetType().Name);
            }
        }

        // Needed so controls owned by the Expander Host can either 
        // access the published content as a FrameworkElement
        public FrameworkElement ControlContent
        {
            get
            {
                return Content as FrameworkElement;
            }
        }

    }

}
