/*
 * Reference-counts this control's registration with a context manager. Only the first Register
 * registers this control and each entry of ChildControls; later calls just raise the count.
 * Unregister removes them only when the count is one. The pop-out and pop-in handlers call
 * Register or Unregister on Globals.ContextManager. LastPopAction starts at PopIn, its default
 * value, and is checked so that repeated events of the same kind leave the count unchanged.
 */
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Controls;

using System;
using System.Collections.Generic;

namespace BelreVo.TaskPane.Popout
{
    public class PopoutContextManagerSensitiveControl : RegionManagerControlBase, IContextHandler
    {
        protected enum PopActions { PopIn, PopOut }
        protected int HostedViewCounter;
        /// <summary>
        /// Must be assigned before the first Register or the Unregister that drops the count from
        /// one, because both iterate over it.
        /// </summary>
        public List<IContextHandler> ChildControls;
        protected PopActions LastPopAction;

        public PopoutContextManagerSensitiveControl()
        {
            HostedViewCounter = 0;
        }

        public void HandlePopInAsContextManagerSensitiveControl(Object sender, EventArgs args)
        {
            if (LastPopAction == PopActions.PopOut)
            {
                Unregister(Globals.ContextManager);
                LastPopAction = PopActions.PopIn;
            }
        }

        public void HandlePopOutAsContextManagerSensitiveControl(Object sender, EventArgs args)
        {
            if (LastPopAction == PopActions.PopIn)
            {
                Register(Globals.ContextManager);
                LastPopAction = PopActions.PopOut;
            }
        }

        public void Register(ContextManagerBase contextManager)
        {
            if (HostedViewCounter == 0)
            {
                contextManager.RegisterContextHandler(this);
                foreach (var control in ChildControls)
                    control.Register(contextManager);
            }
            HostedViewCounter++;
        }

        public void Unregister(ContextManagerBase contextManager)
        {
            // Example: with a count of 2 this only decrements to 1; a later call with a count of 1
            // unregisters everything and leaves 0.
            if (HostedViewCounter == 1)
            {
                contextManager.UnregisterContextHandler(this);
                foreach (var control in ChildControls)
                    control.Unregister(contextManager);
            }
            HostedViewCounter--;
        }
    }

}
