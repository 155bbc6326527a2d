/*
 * Makes the dialog control the root visual of the platform component. On Load, it builds state
 * from the host's stored state and hands that state to the control through the dispatcher.
 */
using BelreVo.Platform.ApplicationInterface;
using System.Windows.Threading;
using System.Windows;
using System.Windows.Media;
using System.Threading;

// connects our WPF Dialog to the platform

namespace AllDisplaysDialog
{
    public class AllDisplaysApplication : WpfComponentApplication
    {
        public AllDisplaysDialogControl Control { get; private set; }
        // caching this saves some processing when we load the dialog in batches
        public static ApplicationState  State   { get; private set; }

        protected override Visual CreateRootVisual()
        {
            Control = new AllDisplaysDialogControl();
            Control.SetParentApplication(this);
            State   = new ApplicationState();

            return Control;
        }

        public override void Load()
        {
            var state = new ApplicationState(base.State);
            State = state;

            // The call is queued on the current thread's dispatcher instead of made directly, so
            // Control.Load runs later with the captured state. It relies on CreateRootVisual
            // having already set Control.
            Dispatcher.CurrentDispatcher.BeginInvoke(
                DispatcherPriority.Normal,
                new ThreadStart(() => Control.Load(state))
            );
        }
    }
}
