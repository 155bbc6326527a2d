using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;
using BelreVo.TaskPane.Lib;

namespace BelreVo.TaskPane.Panes.Detail.Controls
{
    /// <summary>
    /// Textbox that will be focused once it is loaded in the visual tree.
    /// This only behaves as expected on versions 1.8.0 and later of the PowerPoint Taskpane,
    /// as it appears that the loaded event fires while we are still in a couple of nested invocations inside 
    /// the WinForms interop library, and that seems to mess up focus events on the host TaskPane.
    /// Calling Focus() inside a BeginInvoke call fixes it, but it helps to have the control already loaded into the visual tree when it's called.
    /// </summary>
    public class AutoFocusWhenShownTextBox : NotifyKeyboardFocusTextBox
    {
        /// <summary>
        /// Binding property that will determine if this control will automatically focus itself whenever it is shown on the UI.
        /// </summary>
        public static readonly DependencyProperty ShouldAutoFocusWhenShownProperty =
            DependencyProperty.Register("ShouldAutoFocusWhenShown", typeof(bool), typeof(AutoFocusWhenShownTextBox),
                new PropertyMetadata(false));

        /// <summary>
        /// Determines if we should auto-focus the text box.
        /// </summary>
        public bool ShouldAutoFocusWhenShown
        {
            get
            {
                return (bool) GetValue(ShouldAutoFocusWhenShownProperty);
            }
            set
            {
                SetValue(ShouldAutoFocusWhenShownProperty, value);
            }
        }

        /// <summary>
        /// Constructs an instance of AutoFocusWhenShownTextBox
        /// </summary>
        public AutoFocusWhenShownTextBox()
        {
            Loaded += OnLoaded;
        }

        private void OnLoaded(object sender, RoutedEventArgs routedEventArgs)
        {
            try
            {
                // The flag is read at load time, so setting it after the control has loaded has no
                // effect until the next load or visibility change.
                if (ShouldAutoFocusWhenShown)
                {
                    // Focus is posted at Background priority so it runs after the current load and
                    // layout work has finished, not inside the Loaded callback itself.
                    Dispatcher.BeginInvoke(DispatcherPriority.Background, new Action(() =>
                    {
                        // Exceptions are caught here as well, because this lambda runs later on
                        // the dispatcher, outside the outer try block.
                        try
                        {
                            Focus();
                        }
                        catch (Exception ex)
                        {
                            TPLogger.Error("Failed to give focus to the text box on loaded", ex);
                        }
                    }));
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        protected override void OnPropertyChanged(DependencyPropertyChangedEventArgs e)
        {
            // The base call runs first so normal dependency property handling always happens, even
            // if the focus logic below throws.
            base.OnPropertyChanged(e);

            try
            {
                // Only a change to Visible triggers focus; changes to Hidden or Collapsed and all
                // other property changes are ignored.
                if (e.Property == VisibilityProperty && (Visibility)e.NewValue == Visibility.Visible &&
                    ShouldAutoFocusWhenShown)
                {
                    // This uses the same deferred focus as OnLoaded, so a control that becomes
                    // visible again gets focus without being reloaded.
                    Dispatcher.BeginInvoke(DispatcherPriority.Background, new Action(() =>
                    {
                        try
                        {
                            Focus();
                        }
                        catch (Exception ex)
                        {
                            TPLogger.Error(ex);
                        }
                    }));
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }
    }
}
