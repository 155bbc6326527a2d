using EvtaTra.Utilities;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

namespace DMUtilities
{
    /// <summary>
    ///     Collection of utility methods for simulating key presses with SendInput
    /// </summary>
    /// <remarks>
    ///     SendInput is less prone to issues with window focus and foreground in the use cases we have so far.
    /// </remarks>
    public static class KeyboardSendInput
    {
        /// <summary>
        ///     Sends a simple key press to the focused window/element with a single Virtual Key
        /// </summary>
        public static void SendKeyPress(short virtualKey)
        {
            ExecuteSendInput(BuildVirtualKeyPress(virtualKey));
        }

        /// <summary>
        ///     Sends a simple key press to the focused window/element with a single Virtual Key
        /// </summary>
        /// <returns>Operation success (true / false). If false, consult log file for exceptions.</returns>
        public static bool TrySendKeyPress(short virtualKey)
        {
            try
            {
                SendKeyPress(virtualKey);
                return true;
            }
            catch (Exception ex)
            {
                Logger.LogError("Error occured while executing SendKeyPress", ex);
                return false;
            }
        }

        /// <summary>
        ///     Sends a keycombo (multiple key presses simultaneously) to the focused window/element with an array of Virtual Keys
        /// </summary>
        public static void SendComboKeyPress(short[] virtualKeys)
        {
            ExecuteSendInput(BuildComboVirtualKeyPress(virtualKeys));
        }

        enum InputAction
        {
            Down = 0,
            Up = 1
        }

        private static void ExecuteSendInput(Win.INPUT[] inputs)
        {
            //prevents our key-presses from interfering with user. I.e., the user trying to Alt+Tab while we're doing key presses.
            var input_blocked_successfully = Win.BlockInput(true);
            try
            {
                // The structure size passed must match the marshalled INPUT, or SendInput rejects
                // the whole batch.
                var result = Win.SendInput((uint)inputs.Length, inputs, Marshal.SizeOf(typeof(Win.INPUT)));
                // Fewer inserted events than requested counts as failure, but events already
                // inserted are not withdrawn.
                if (result != inputs.Length)
                    throw new Exception("Unable to send all inputs");
                // Flushing lets queued messages be handled before input is unblocked.
                WaitForProcessing();
            }
            finally
            {
                //restore user's keyboard/mouse input
                if (input_blocked_successfully)
                    Win.BlockInput(false);
            }
        }

        private static void WaitForProcessing()
        {
            System.Windows.Forms.SendKeys.Flush();
        }

        private static Win.INPUT[] BuildVirtualKeyPress(short virtualKey)
        {
            // A press is a key-down event followed by a key-up event for the same key.
            return new[]
            {
                BuildKeyInput(virtualKey, InputAction.Down),
                BuildKeyInput(virtualKey, InputAction.Up)
            };
        }

        /// <summary>
        /// Keys go down in the given order and come up in reverse, so for {Ctrl, C} the sequence is
        /// Ctrl down, C down, C up, Ctrl up. An empty array sends no input.
        /// </summary>
        private static Win.INPUT[] BuildComboVirtualKeyPress(short[] virtualKeys)
        {
            var inputs = new List<Win.INPUT>();
            foreach (var key in virtualKeys)
                inputs.Add(BuildKeyInput(key, InputAction.Down));
            foreach (var key in virtualKeys.Reverse())
                inputs.Add(BuildKeyInput(key, InputAction.Up));
            return inputs.ToArray();
        }

        private static Win.INPUT BuildKeyInput(short vk, InputAction action)
        {
            // Zero means key down; the key-up flag is added only for Up.
            var actionFlags = 0;
            if (action == InputAction.Up)
                actionFlags |= (int)Win.EventFlags.KEYEVENTF_KEYUP;
            var input = new Win.INPUT
            {
                type = (int)Win.InputType.INPUT_KEYBOARD,
                inputUnion = new Win.INPUTUNION
                {
                    ki = new Win.KEYBDINPUT
                    {
                        wVk = vk,
                        dwFlags = actionFlags,
                        dwExtraInfo = IntPtr.Zero,
                        time = 0,
                    }
                }
            };
            // Navigation and editing keys need the extended flag, or they may be read as their
            // numeric keypad versions.
            if (IsExtendedKey(vk))
                input.inputUnion.ki.dwFlags |= (int)Win.EventFlags.KEYEVENTF_EXTENDEDKEY;
            return input;
        }

        private static bool IsExtendedKey(short virtualKey)
        {
            switch (virtualKey)
            {
                case Firefox.KeyCodes.SendInputKeyCodes.UpArrow:
                case Firefox.KeyCodes.SendInputKeyCodes.DownArrow:
                case Firefox.KeyCodes.SendInputKeyCodes.LeftArrow:
                case Firefox.KeyCodes.SendInputKeyCodes.RightArrow:
                case Firefox.KeyCodes.SendInputKeyCodes.PageUp:
                case Firefox.KeyCodes.SendInputKeyCodes.PageDown:
                case Firefox.KeyCodes.SendInputKeyCodes.Home:
                case Firefox.KeyCodes.SendInputKeyCodes.End:
                case Firefox.KeyCodes.SendInputKeyCodes.Insert:
                case Firefox.KeyCodes.SendInputKeyCodes.Delete: return true;
                default: return false;
            }
        }

        /// <summary>
        ///     SendInput marshalling can be slow and we may need to send a lot of inputs quickly.
        ///     Inputs are queued and sent together when SendQueuedPresses is called.
        /// </summary>
        /// <remarks>
        ///   _batch.QueueKeyPress(ALT);
        ///   _batch.QueueKeyPress(F);
        ///   _batch.SendQueuedPresses();
        /// </remarks>
        public class Batcher
        {
            /// <summary>
            ///     Queues up a simple key press to the focus window/element with a single Virtual Key. NOTE: This does
            ///     not take place until SendQueuedPresses is called.
            /// </summary>
            public void QueueKeyPress(short virtualKey)
            {
                // Nothing is sent here; presses build up until SendQueuedPresses.
                _queuedInputs.AddRange(BuildVirtualKeyPress(virtualKey));
            }

            /// <summary>
            ///     Queues up a key combo (multiple key presses simultaneously) to the focus window/element with  an array of
            ///     Virtual Keys. NOTE: This does not take place until SendQueuedPresses is called.
            /// </summary>
            public void QueueComboKeyPress(short[] virtualKeys)
            {
                _queuedInputs.AddRange(BuildComboVirtualKeyPress(virtualKeys));
            }

            /// <summary>
            ///     Sends all queued key presses at once, then flushes the queued list.
            /// </summary>
            public void SendQueuedPresses()
            {
                try
                {
                    ExecuteSendInput(_queuedInputs.ToArray());
                }
                finally
                {
                    // The queue is cleared even when sending throws, so failed presses are never
                    // resent.
                    _queuedInputs.Clear();
                }
            }

            List<Win.INPUT> _queuedInputs = new List<Win.INPUT>();
        }
    }
}
