/*
 * Maps the script-facing broadcast menu calls onto a menu wrapper and translates the mode between
 * its enum value and its name string.
 */
using BelreVo.Platform.ApplicationInterface;
using System;
using System.Collections.Generic;

namespace BelreVo.Platform.Browser
{
    /// <summary>
    /// Implements delegate interface using the actual BroadcastMenu
    /// </summary>
    public class BroadcastMenuFunctionsDelegateImpl : BroadcastMenuFunctionsDelegate
    {
        private BroadcastMenuWrapper broadcastMenu;

        public BroadcastMenuFunctionsDelegateImpl(BroadcastMenuWrapper broadcastMenu)
        {
            this.broadcastMenu = broadcastMenu;
        }

        public bool ShouldDisplayMenu()
        {
            return broadcastMenu.ShouldDisplayMenu;
        }

        public string GetBroadcastMode()
        {
            // Uses the enum name, which is the same form that SetBroadcastMode parses back.
            return broadcastMenu.BroadcastMode.ToString();
        }

        public void SetBroadcastMode(string name)
        {
            BroadcastMode mode;
            // Enum.TryParse is case-sensitive here and also accepts numeric strings. A name that
            // fails to parse, including null, leaves the current mode unchanged.
            if (Enum.TryParse(name, out mode))
            {
                broadcastMenu.BroadcastMode = mode;
            }
        }

        public bool GetAuditEnabled()
        {
            return broadcastMenu.AuditEnabled;
        }

        public void SetAuditEnabled(bool enabled)
        {
            broadcastMenu.AuditEnabled = enabled;
        }

        public string[] GetAvailableBroadcastModes()
        {
            // Modes are listed in the fixed order Receive, Send, SendAndReceive, Off, each one
            // only if the menu reports it. For example, HasSend and HasOff alone give ["Send",
            // "Off"], and none of them gives an empty array.
            var modes = new List<string>();

            if (broadcastMenu.HasReceive)
            {
                modes.Add(BroadcastMode.Receive.ToString());
            }
            if (broadcastMenu.HasSend)
            {
                modes.Add(BroadcastMode.Send.ToString());
            }
            if (broadcastMenu.HasSendAndReceive)
            {
                modes.Add(BroadcastMode.SendAndReceive.ToString());
            }
            if (broadcastMenu.HasOff)
            {
                modes.Add(BroadcastMode.Off.ToString());
            }

            return modes.ToArray();
        }
    }
}
