/*
 * Connects a ComponentApplication to its host in two directions. Notifications from the component
 * become Fire calls on the host's IEventSinkNative. Requests the component makes go to the
 * controller passed to SetController, and each returns a bool telling whether a controller was
 * there to take it. Until SetController runs, and after Dispose, every request returns false and
 * BroadcastMenu returns null. After Dispose every notification is also skipped.
 */
using System;
using System.Linq;
using BelreVo.Interop.MelsaTor;
using BelreVo.Platform.ApplicationInterface.Scripting;

namespace BelreVo.Platform.ApplicationInterface
{
    /// <summary>
    /// The host's side of a loaded component: what the component reports (close requests, property
    /// changes, script results, menus) goes to the host's event sink; what it asks for (controller
    /// id, e-mail, shortcuts, channels, broadcast menu) goes to the controller the host hands in.
    /// </summary>
    internal class HostHook : IHostHook
    {
        /// <summary>
        /// Readonly and kept after Dispose; only the sink and the controller are cleared.
        /// </summary>
        private readonly ComponentApplication _app;
        /// <summary>
        /// Not readonly, because Dispose clears it, so every method checks it for null before
        /// firing.
        /// </summary>
        private IEventSinkNative _eventSink;
        private IMelsaTorController _controller;

        internal HostHook(ComponentApplication app, IEventSinkNative eventSink)
        {
            _app = app;
            _eventSink = eventSink;
        }

        /// <summary>
        /// Can be called at any time, and a later call replaces the controller.
        /// </summary>
        internal void SetController(IMelsaTorController controller)
        {
            _controller = controller;
        }

        /// <summary>
        /// Only a marquee controller carries the id, e-mail, shortcut and channel requests.
        /// </summary>
        private IBelreVoMarqueePluginController MarqueeController => _controller as IBelreVoMarqueePluginController;

        public void Dispose()
        {
            _eventSink = null;
            _controller = null;
        }

        public void CloseApplication()
        {
            // The null-conditional skips the call entirely once the sink is gone.
            _eventSink?.FireRequestCloseEvent();
        }

        public void AugmentMenu(IMenu menu)
        {
            _eventSink?.FireContextMenuEvent(menu);
        }

        public void PropertyChanged(string property)
        {
            // One null check here covers every case below, since each of them fires on the sink.
            if (_eventSink == null)
            {
                return;
            }

            // The cases match the component's property names, and any other name is ignored, so a
            // property the host should learn of needs its own case.
            switch (property)
            {
                case "Title":
                    _eventSink.FireCaptionChangedEvent(_app.Title);
                    break;
                case "ActiveSymbols":
                    // The host receives an array built from the current symbols, not the live
                    // sequence.
                    _eventSink.FireSymbolsChangedEvent(_app.ActiveSymbols.ToArray());
                    break;
                case "ActivePortfolios":
                    // Each portfolio goes to the host as its ArgsMap, boxed to object to fill the
                    // event's object array.
                    _eventSink.FirePortfoliosChangedEvent(_app.ActivePortfolios.Select(p => (object)p.ArgsMap).ToArray());
                    break;
                case "ScrollbarVisible":
                    _eventSink.FireUpdatePropertyEvent(ComponentProperties_t.SCROLLBAR_VISIBILITY, _app.ScrollbarVisible);
                    break;
                case "ToolbarVisible":
                    _eventSink.FireUpdatePropertyEvent(ComponentProperties_t.TOOLBAR_VISIBILITY, _app.ToolbarVisible);
                    break;
                case "Width":
                    _eventSink.FireUpdatePropertyEvent(ComponentProperties_t.WIDTH, _app.Width);
                    break;
                case "Height":
                    _eventSink.FireUpdatePropertyEvent(ComponentProperties_t.HEIGHT, _app.Height);
                    break;
                // The double cast carries the number, not the name, so the two enums must keep
                // matching numeric values for the mapping in the comment below to hold.
                case "BroadcastMode":
                    // Off, Send, Receive and SendAndReceive have the host's values NONE, SEND, RECV
                    // and SEND_AND_RECV.
                    _eventSink.FireUpdatePropertyEvent(ComponentProperties_t.BROADCAST_MODE, (ComponentBroadcastMode_t)(int)_app.BroadcastMode);
                    break;
                case "IsChannelAuditTurnedOn":
                    _eventSink.FireUpdatePropertyEvent(ComponentProperties_t.CHANNEL_AUDIT, _app.IsChannelAuditTurnedOn);
                    break;
                case "IsNavigationEnabled":
                    _eventSink.FireUpdatePropertyEvent(ComponentProperties_t.NAVIGATION_ENABLED, _app.IsNavigationEnabled);
                    break;
                case "ShouldNavigationMatchAllProperties":
                    _eventSink.FireUpdatePropertyEvent(ComponentProperties_t.NAVIGATION_MATCH_ALL, _app.ShouldNavigationMatchAllProperties);
                    break;
            }
        }

        public void ScriptActionComplete(ScriptResult result)
        {
            // Only Success and ErrorMessage reach the host. With no sink the whole call, arguments
            // included, is skipped, so result is not read.
            _eventSink?.FireScriptActionCompleteEvent(result.Success, result.ErrorMessage);
        }

        public bool GetControllerId(out string id)
        {
            // Without a marquee controller the id is null, and an empty id from a controller also
            // counts as failure.
            id = MarqueeController?.ControllerID;
            return !string.IsNullOrEmpty(id);
        }

        public bool ShareComponentAsEmail()
        {
            // The property is read once, so the call and the returned result both use the same
            // controller even if SetController runs in between.
            var controller = MarqueeController;
            controller?.SendCurrentComponentAsEmail();
            // True only means a marquee controller took the request, not that the e-mail was sent.
            return controller != null;
        }

        public bool ManageShortcuts()
        {
            var controller = MarqueeController;
            controller?.ManageShortcuts();
            return controller != null;
        }

        public bool AddChannelWithName(string name)
        {
            var controller = MarqueeController;
            // Adding a channel goes to the controller as SetBroadcastChannel.
            controller?.SetBroadcastChannel(name);
            return controller != null;
        }

        public bool RemoveChannelWithName(string name)
        {
            var controller = MarqueeController;
            controller?.RemoveBroadcastChannel(name);
            return controller != null;
        }

        /// <summary>
        /// Built from the controller's menu item flags and its channels, which come as the map that
        /// SetProperty reads for ACTIVE_CHANNELS; null without a controller.
        /// </summary>
        public BroadcastMenu BroadcastMenu
        {
            get
            {
                if (_controller == null)
                {
                    return null;
                }

                // A null value counts as 0. A value that cannot convert to a number makes
                // Convert.ToInt32 throw.
                var items = (BroadcastMenuItem)Convert.ToInt32(_controller[ComponentProperties_t.BROADCAST_MENU_ITEMS] ?? 0);
                // A value that is not an IArgsMap leaves channelsMap null, and the menu then gets
                // an empty channel list.
                var channelsMap = _controller[ComponentProperties_t.ACTIVE_CHANNELS] as IArgsMap;
                object channels = null;
                // channels starts null, so if Read sets nothing the list below ends up empty.
                channelsMap?.Read("Channels", ref channels);
                // A value that is not an Array gives an empty list, while an array holding a
                // non-string makes Cast throw when ToList runs.
                var channelNames = (channels as Array)?.Cast<string>().ToList() ?? new System.Collections.Generic.List<string>();

                // The second argument tells whether any item flag is set, and the third whether
                // there is at least one channel. For example, no flags with channels ["A"] gives
                // false and true.
                return new BroadcastMenu(items, items != BroadcastMenuItem.None, channelNames.Count > 0, channelNames);
            }
        }
    }
}
