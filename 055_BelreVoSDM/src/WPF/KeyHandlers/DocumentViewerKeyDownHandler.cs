/*
 * Routes key presses in the document viewer to DocumentViewModel actions. The WPF overload
 * converts the event to its Windows Forms form, runs the shared handler and copies Handled back,
 * so both event types end in the same switches. Plain keys and Control combinations use separate
 * tables, and Shift or Alt without Control are not handled here. Each action's bool result becomes
 * args.Handled, and exceptions are logged rather than rethrown.
 */
using System;
using System.Windows.Input;
using BelreVo.SDM.Lib.Utilities;
using BelreVo.SDM.WPF.ViewModels.Document;
using SDMUtilities.Models;
using Keys = System.Windows.Forms.Keys;
using KeyEventArgs = System.Windows.Forms.KeyEventArgs;
using System.Windows.Forms;
using EvtaTra.Utilities;
using DMUtilities;

namespace BelreVo.SDM.WPF.KeyHandlers
{
    /// <summary>
    /// Manages key events for the document viewer
    /// </summary>
    public class DocumentViewerKeyDownHandler : KeyHandlerBase
    {
        /// <summary>
        /// View model that receives every action; set once in the constructor.
        /// </summary>
        private readonly DocumentViewModel _document;

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="document">The view model of the document viewer.</param>
        public DocumentViewerKeyDownHandler(DocumentViewModel document)
        {
            _document = document;
        }

        /// <summary>
        /// Handles the KeyDown event. Will not execute if the key event is already
        /// marked as handled.
        /// </summary>
        protected override void OnHandlingKeyEvent(KeyEventArgs args)
        {
            // The base call runs first, so if the base marks the event handled, the check below
            // stops processing.
            base.OnHandlingKeyEvent(args);

            if (args.Handled)
            {
                AppEnvironment.LogKeyboardDebuggingMessage("The event arg is already marked as handled. Skipping key handling in DocumentViewerKeyDownHandler");
                return;
            }
            try
            {
                AppEnvironment.LogKeyboardDebuggingMessage("DocumentViewerKeyDownHandler is handling the key stroke.");

                var handled = false;
                // This branch is for no modifier at all. Any combination with Control goes to the
                // else branch, even with Shift or Alt, while Shift or Alt alone leaves handled
                // false.
                if (!args.Shift && !args.Control && !args.Alt)
                {
                    // space key
                    switch (args.KeyCode)
                    {
                        case Keys.Space:
                            handled = _document.EnterRowMode();
                            break;
                        // delete key
                        case Keys.Back:
                        case Keys.Delete:
                            handled = _document.HandleBackspaceDeleteKeyEvent(args.KeyValue);
                            break;
                        case Keys.Return:
                            // With no navigation mode active the method returns before assigning
                            // Handled, so Enter stays unhandled and reaches other handlers.
                            if (_document.CurrentNavigationMode == NavigationMode.None)
                                return;

                            handled = _document.HandleEnterKeyEvent();
                            break;
                        case Keys.Escape:
                            handled = _document.HandleEscKeyEvent();
                            break;
                        case Keys.Left:
                        case Keys.Up:
                        case Keys.Right:
                        case Keys.Down:
                            // false tells the view model that Control is not held; keys not listed
                            // in this switch stay unhandled.
                            handled = _document.HandleArrowKeyEvent(args, false);
                            break;
                    }
                }
                else if (args.Control)
                {
                    switch (args.KeyCode)
                    {
                        // LineFeed and Return share the Ctrl+Enter path, with the same
                        // navigation-mode guard as plain Enter.
                        case Keys.LineFeed:
                        case Keys.Return:
                            if (_document.CurrentNavigationMode == NavigationMode.None)
                                return;

                            handled = _document.HandleCtrlEnterKeyEvent();
                            break;
                        case Keys.Space:
                            // Column mode and copy report handled unconditionally, while the other
                            // actions return their own result.
                            _document.EnterColumnMode();
                            handled = true;
                            break;
                        case Keys.C:                        
                        case Keys.Insert:
                            _document.Copy();
                            handled = true;
                            break;
                        default:
                            // Any other Control combination, e.g. Ctrl+Left, goes to the arrow
                            // handler with true, and its result decides whether the key is
                            // consumed.
                            handled = _document.HandleArrowKeyEvent(args, true);
                            break;
                    }
                }
                args.Handled = handled;
            }
            catch (Exception ex)
            {
                // On failure Handled keeps its earlier value, which is false, because the check
                // above already returned when it was true.
                Logger.LogError("Exception happened when trying to handle key: " + args.KeyCode, ex);
            }
        }  
        
        protected override void OnHandlingKeyEvent(System.Windows.Input.KeyEventArgs args)
        {
            // Handled is copied back because the converted arguments are a separate object from
            // the WPF event.
            var winFormKeyEventArgs = args.ToWinFormVersion();
            OnHandlingKeyEvent(winFormKeyEventArgs);
            args.Handled = winFormKeyEventArgs.Handled;
        }
    }
}
