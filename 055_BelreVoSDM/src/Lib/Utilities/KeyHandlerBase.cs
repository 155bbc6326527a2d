/*
 * Base class for key handlers that take Windows Forms, WPF, low-level hook or raw page/key
 * code/flags events. Every public HandleKeyEvent overload runs a begin hook, the handling hook and
 * an end hook, always in that order. The begin and end hooks log the key and whether the event is
 * marked handled, so the two log lines show whether the middle step handled it. The handling hooks
 * do nothing here; subclasses override them.
 */
using System.Windows;
using System.Windows.Forms;

namespace BelreVo.SDM.Lib.Utilities
{
    using System.Windows.Input;
    using EvtaTra.Utilities;
    using EvtaTra.Utilities.ExtensionMethods;
    using WPF;

    public abstract class KeyHandlerBase
    {
        /// <summary>
        /// The same args object passes through all three steps, so a Handled flag set while
        /// handling shows up in the end log.
        /// </summary>
        public void HandleKeyEvent(System.Windows.Forms.KeyEventArgs args)
        {
            OnHandleKeyEventBegin(args);
            OnHandlingKeyEvent(args);
            OnHandleKeyEventEnd(args);
        }

        public void HandleKeyEvent(System.Windows.Forms.KeyPressEventArgs args)
        {
            OnHandleKeyEventBegin(args);
            OnHandlingKeyEvent(args);
            OnHandleKeyEventEnd(args);
        }

        public void HandleKeyEvent(KeyboardHookEventArgs args)
        {
            OnHandleKeyEventBegin(args);
            OnHandlingKeyEvent(args);
            OnHandleKeyEventEnd(args);
        }

        public void HandleKeyEvent(System.Windows.Input.KeyEventArgs args)
        {
            OnHandleKeyEventBegin(args);
            OnHandlingKeyEvent(args);
            OnHandleKeyEventEnd(args);
        }

        /// <summary>
        /// Only the handling step gets retVal by reference, so it alone can change the value the
        /// caller receives.
        /// </summary>
        public void HandleKeyEvent(int lPage, int iKeyCode, int iFlags, ref bool retVal)
        {
            OnHandleKeyEventBegin(lPage, iKeyCode, iFlags);
            OnHandlingKeyEvent(lPage, iKeyCode, iFlags, ref retVal);
            OnHandleKeyEventEnd(lPage, iKeyCode, iFlags);
        }

        protected virtual void OnHandleKeyEventBegin(System.Windows.Forms.KeyEventArgs args)
        {
            AppEnvironment.LogKeyboardDebuggingMessage(
                $"{GetType().Name} begin handling key [{args.ToFormattedString()}]. Event args handled? {args.Handled}.");
        }

        /// <summary>
        /// Empty by default, so a handler that overrides no handling hook only writes the two log
        /// lines.
        /// </summary>
        protected virtual void OnHandlingKeyEvent(System.Windows.Forms.KeyEventArgs args)
        { }

        protected virtual void OnHandleKeyEventEnd(System.Windows.Forms.KeyEventArgs args)
        {
            AppEnvironment.LogKeyboardDebuggingMessage(
                $"{GetType().Name} finished handling key [{args.ToFormattedString()}]. Event args handled? {args.Handled}.");
        }

        protected virtual void OnHandleKeyEventBegin(System.Windows.Input.KeyEventArgs args)
        {
            AppEnvironment.LogKeyboardDebuggingMessage(
                $"{GetType().Name} begin handling key [{args.ToFormattedString()}]. Event args handled? {args.Handled}.");
        }

        protected virtual void OnHandlingKeyEvent(System.Windows.Input.KeyEventArgs args)
        { }

        protected virtual void OnHandleKeyEventEnd(System.Windows.Input.KeyEventArgs args)
        {
            AppEnvironment.LogKeyboardDebuggingMessage(
                $"{GetType().Name} finished handling key [{args.ToFormattedString()}]. Event args handled? {args.Handled}.");
        }

        protected virtual void OnHandleKeyEventBegin(KeyPressEventArgs args)
        {
            AppEnvironment.LogKeyboardDebuggingMessage(
                $"{GetType().Name} begin handling key [{args.KeyChar}]. Event args handled? {args.Handled}.");
        }

        protected virtual void OnHandlingKeyEvent(KeyPressEventArgs args)
        { }

        protected virtual void OnHandleKeyEventEnd(KeyPressEventArgs args)
        {
            AppEnvironment.LogKeyboardDebuggingMessage(
                $"{GetType().Name} finished handling key [{args.KeyChar}]. Event args handled? {args.Handled}.");
        }

        /// <summary>
        /// KeyDown is the key value combined with the modifier flags, as built by
        /// KeyboardHookEventArgs.
        /// </summary>
        protected virtual void OnHandleKeyEventBegin(KeyboardHookEventArgs args)
        {
            AppEnvironment.LogKeyboardDebuggingMessage(
                $"{GetType().Name} begin handling key [{args.KeyDown}]. Event args handled? {args.Handled}.");
        }

        protected virtual void OnHandlingKeyEvent(KeyboardHookEventArgs args)
        { }

        protected virtual void OnHandleKeyEventEnd(KeyboardHookEventArgs args)
        {
            AppEnvironment.LogKeyboardDebuggingMessage(
                $"{GetType().Name} finished handling key [{args.KeyDown}]. Event args handled? {args.Handled}.");
        }

        /// <summary>
        /// The key code is logged as a char, so a code of 65 shows as 'A'.
        /// </summary>
        protected virtual void OnHandleKeyEventBegin(int lPage, int iKeyCode, int iFlags)
        {
            AppEnvironment.LogKeyboardDebuggingMessage($"{GetType().Name} begin handling key [{(char) iKeyCode}].");
        }

        protected virtual void OnHandlingKeyEvent(int lPage, int iKeyCode, int iFlags, ref bool retVal)
        { }

        protected virtual void OnHandleKeyEventEnd(int lPage, int iKeyCode, int iFlags)
        {
            AppEnvironment.LogKeyboardDebuggingMessage($"{GetType().Name} finished handling key [{(char) iKeyCode}].");
        }
    }

}
