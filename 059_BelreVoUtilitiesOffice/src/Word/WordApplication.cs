using System;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.Runtime.InteropServices;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.CompatibilityOptimizer;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.Word;

namespace BelreVo.Utilities.Office.Word
{
    /// <summary>
    /// Class that provides information about the Microsoft Office Word
    /// application object.
    /// </summary>
    [SuppressMessage("Microsoft.Maintainability", "CA1506:AvoidExcessiveClassCoupling", Justification="Need to refactor this class")]
    public class WordApplication : OfficeApplication
    {
        /// <summary>
        /// Runs once per process before the first WordApplication is used; a failing compatibility
        /// update is only logged so that it never stops the type from initializing.
        /// </summary>
        static WordApplication()
        {
            // Do not allow the updater to cause false negatives on operations
            try
            {
                OptimizeForCompatibilityUpdater.ForWord().Update();
            }
            catch (Exception e)
            {
                OfficeLogger.Error(e);
            }
        }
        
        /// <summary>
        /// Constructor for WordApplication.
        /// </summary>
        /// <param name="app">The Word Application object.</param>
        public WordApplication(Microsoft.Office.Interop.Word.Application app)
            : base(app)
        {
        }

        /// <summary>
        /// Gets the underlying Word application object.
        /// </summary>
        protected Microsoft.Office.Interop.Word.Application WordApp
        {
            // Null when the base holds something other than a Word Application, so callers that
            // dereference it fall into their own catch blocks.
            get { return OfficeApp as Microsoft.Office.Interop.Word.Application; }
        }

        /// <returns>An OfficeAppInfo object describing the Word application
        /// object.</returns>
        public override OfficeAppInfo GetOfficeAppInfo()
        {
            try
            {
                CheckContext();
                // The third value is the Word top-level window class, the same one Hwnd searches
                // for.
                return new OfficeAppInfo(WordApp.Name, WordApp.Version, "OpusApp");
            }
            catch (Exception e)
            {
                HandleError(e);
                return null;
            }
        }

        /// <returns>Whether or not the Word app object is still valid.</returns>
        public override bool AppIsValid()
        {
            try
            {
                CheckContext();
                // UserControl is false when Word was started by automation rather than by the
                // user, so such an instance is reported as invalid.
                return WordApp != null && WordApp.UserControl;
            }
            catch (Exception e)
            {
                HandleError(e);
                return false;
            }
        }

        /// <returns>Whether or not the Word app object supports SDI or MDI.</returns>
        public override bool IsSingleDocumentInterface
        {
            // Word gives each document its own top-level window, so this is always true.
            get { return true; }
        }

        /// <returns>Whether or not Word is in full screen (reading) view.</returns>
        public override bool DisplayFullScreen
        {
            get
            {
                try
                {
                    CheckContext();
                    // Any COM failure, such as having no active window, is routed to HandleError
                    // and read as not full screen.
                    return WordApp.ActiveWindow.ActivePane.View.Type == WdViewType.wdReadingView;
                }
                catch (Exception e)
                {
                    HandleError(e);
                    return false;
                }
            }
        }

        /// <summary>
        /// This method is called within CheckBusy to make a dummy Office
        /// call to test for the "call was rejected by callee" Office error.
        /// </summary>
        [DebuggerStepThrough]
        protected override void DummyOpCheckBusy()
        {
            // Reads a web option and writes back the same value, so the call touches Word without
            // changing state; a busy Word rejects it and CheckBusy can detect that.
            if (WordApp != null)
            {
                var opts = WordApp.DefaultWebOptions();
                var val = opts.UpdateLinksOnSave;
                opts.UpdateLinksOnSave = val;
            }
        }

        /// <returns>The application window handle.</returns>
        public override IntPtr Hwnd
        {
            get
            {
                try
                {
                    CheckContext();
                    IntPtr ret;

                    // Trick to get around suppressing Factbook under Word.
                    // We are assuming that the application object is a per-
                    // process singleton.  If that changes, we will need to
                    // get the window according to ActiveWindow.
                    string caption = WordApp.Caption;
                    // The caption is set to a fixed value before searching so that FindWindow can
                    // match the class plus the composed "document - app" caption.
                    WordApp.Caption = "Microsoft Office Word";
                    try
                    {
                        // ActiveWindowCaption reads the caption again, so it sees the fixed value
                        // set just above, not the user's caption.
                        ret = WinApi.FindWindow("OpusApp", ActiveWindowCaption);
                        if (ret.Equals(IntPtr.Zero))
                        {
                            Log.Warn("Failed to find Word window handle");
                        }
                    }
                    finally
                    {
                        // Restored in finally so the user's caption comes back even when
                        // FindWindow throws; SetCaption swallows its own errors so it cannot hide
                        // the result.
                        SetCaption(caption);
                    }
                    return ret;
                }
                catch (Exception e)
                {
                    HandleError(e);
                    // Zero matches what FindWindow returns on a miss, so callers test one value
                    // for every failure.
                    return IntPtr.Zero;
                }
            }
        }

        /// <summary>
        /// Method to set the window caption.
        /// </summary>
        /// <param name="newCaption">The new caption.</param>
        private void SetCaption(string newCaption)
        {
            // In the destructor, the window may be gone
            try
            {
                WordApp.Caption = newCaption;
            }
            catch (Exception e)
            {
                HandleError(e);
            }
        }

        /// <returns>The widndow caption.</returns>
        public string ActiveWindowCaption
        {
            get
            {
                try
                {
                    CheckContext();
                    Microsoft.Office.Interop.Word.Window window = ActiveWindow;
                    string activeWindowCaption = WordApp.Caption;
                    if (window != null)
                    {
                        // Example: window "Report.docx" and app caption "Microsoft Office Word"
                        // give "Report.docx - Microsoft Office Word".
                        activeWindowCaption = window.Caption + " - " + activeWindowCaption;
                    }
                    return activeWindowCaption;
                }
                catch (Exception e)
                {
                    HandleError(e);
                    return null;
                }
            }
        }

        /// <returns>The Word Window for the active document.</returns>
        public Microsoft.Office.Interop.Word.Window ActiveWindow
        {
            [DebuggerStepThrough]
            get
            {
                try
                {
                    CheckContext();
                    // Checks Count first because ActiveWindow throws when no window is open;
                    // errors here return null without going through HandleError.
                    return WordApp.Windows.Count > 0 ? WordApp.ActiveWindow : null;
                }
                catch (Exception)
                {
                    return null;
                }
            }
        }

        /// <returns>The Word document object for the active document.</returns>
        public Document ActiveDocument
        {
            [DebuggerStepThrough]
            get
            {
                try
                {
                    CheckContext();
                    return WordApp.ActiveDocument;
                }
                catch (Exception e)
                {
                    HandleError(e);
                    return null;
                }
            }
        }

        /// <returns>Returns true if there exists an active doucment.</returns>
        public bool HasActiveDocument
        {
            get { return ActiveDocument != null; }
        }

        /// <returns>Returns true if there exists an active window.</returns>
        public bool HasActiveWindow
        {
            get { return ActiveWindow != null; }
        }

        /// <summary>
        /// Saves the document.
        /// </summary>
        public override void Save()
        {
            try
            {
                CheckContext();

                // Looks up the built-in Save command by its control ID and runs it as if clicked,
                // instead of calling Document.Save.
                CommandBarControl commandBarControl = WordApp.CommandBars.FindControl(
                    Type.Missing, // Type
                    3, // unique ID of the Save control
                    Type.Missing, // Tag
                    Type.Missing); // Visible
                if (commandBarControl == null)
                {
                    throw new NullReferenceException("Unable to locate Excel's Save control.");
                }

                // A disabled Save control is skipped silently and no error is raised.
                if (commandBarControl.Enabled)
                {
                    commandBarControl.Execute();
                }
            }
            catch (Exception e)
            {
                HandleError(e);
            }
        }
    }
}
