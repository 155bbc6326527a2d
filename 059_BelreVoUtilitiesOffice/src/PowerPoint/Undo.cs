using BelreVo.Utilities.Office.PowerPoint.Interfaces;
using Microsoft.Office.Interop.PowerPoint;
using System;

namespace BelreVo.Utilities.Office.PowerPoint
{
    /// <summary>
    /// allows undo to be toggled on/off. note: this is ignored in the presentation builder to
    /// prevent users from being spammed with the "save before begin presentation builder
    /// question every time they type someting into a cell
    /// </summary>
    public class Undo : IUndo
    {
        /// <summary>
        /// The application wrapper is required; the constructor rejects null.
        /// </summary>
        private readonly PowerPointApplication _alvatecPowerPointApp;

        private Application HostApp
        {
            get { return _alvatecPowerPointApp.OfficeApp as Application; }
        }

        public Undo (PowerPointApplication app)
        {
            _alvatecPowerPointApp = app ?? throw new ArgumentNullException("app");
        }

        #region Implementation

        public void BeginUndo ()
        {
            PunctuateUndoStack();
        }

        public void EndUndo (string undoEntryText)
        {
            // With no active presentation the label is skipped, but the undo break is still
            // inserted.
            if (HostApp.ActivePresentation != null)
            {
                HostApp.ActivePresentation.SetUndoText(undoEntryText);
            }
            PunctuateUndoStack();
        }

        /// <summary>
        /// After calling this method, `Ctrl-Z`-ing in the PowerPoint client will now configure that ``undoEntryText`` should appear next to "Undo"
        /// in the client.
        /// </summary>
        public void EndUndo (string undoEntryText, Presentation presentation)
        {
            // Unlike the other overload, this one throws when the presentation is null.
            SetUndoText(undoEntryText, presentation);
            PunctuateUndoStack();
        }

        /// <summary>
        /// After calling this method, `Ctrl-Z`-ing in the PowerPoint client will now configure that `undoEntryText` should appear next to "Undo"
        /// in the client.
        /// </summary>
        /// <param name="undoEntryText">The string to show in the client.</param>
        /// <param name="presentation">A presentation - must have been opened in the automation.</param>
        public void SetUndoText(string undoEntryText, Presentation presentation)
        {
            if (presentation == null)
            {
                throw new ArgumentNullException(nameof(presentation));
            }
            presentation.SetUndoText(undoEntryText);
        }

        #endregion

        /// <summary>
        /// Initiates a new undo group and purges the undo stack.
        /// </summary>
        private void PunctuateUndoStack()
        {
            try
            {
                // Version 14 is the lowest accepted by the check below for the StartNewUndoEntry
                // path.
                if (Is2010OrNewer)
                {
                    PunctuateUndoStack2010AndLater();
                }
                else
                {
                    PunctuateUndoStackPre2010();
                }
            }
            catch(Exception e)
            {
                OfficeLogger.Error(e);
            }
        }

        [System.Diagnostics.DebuggerStepThrough]
        private void PunctuateUndoStackPre2010()
        {
            try
            {
                //This appears to only work on 2007.
                HostApp.Run("HopeThisDoesntExist");  //injects an "undo break" into the undo history
            }
            catch
            {
                //We will get an error if the macro we are trying to run doesn't exist - it doesn't exist
            }
        }

        private void PunctuateUndoStack2010AndLater()
        {
            // Late-bound so the call compiles against interop assemblies that may not declare
            // StartNewUndoEntry.
            dynamic app = HostApp;
            app.StartNewUndoEntry();
        }

        /// <summary>
        /// Indicates whether the current PowerPoint version is 2010 or newer.
        /// </summary>
        private bool Is2010OrNewer
        {
            get
            {
                try
                {
                    // Hope to catch hanging process case
                    return double.Parse(HostApp.Version) >= 14;
                }
                catch(Exception e)
                {
                    OfficeLogger.Error(e);
                    // Falls back to the newer API when the version cannot be read.
                    return true;
                }
            }
        }

        #region IUndo Members

        /// <summary>
        /// Retuns an IDisposable instance that, when Disposed of, will register the passed in
        /// `undoEntryText` to the PowerPoint Application undo stack.
        /// </summary>
        /// <param name="undoEntryText"></param>
        public IDisposable UndoWrapper (string undoEntryText)
        {
            // The undo break is placed when the object is created, and the labelled break when it
            // is disposed, so actions inside a using block form one named undo step.
            return new UndoUnit(undoEntryText, this);
        }

        private class UndoUnit : IDisposable
        {
            private readonly string _undoEntryText;
            private readonly Undo _undoInstance;
            private bool _isDisposed;

            public UndoUnit (string undoEntryText, Undo undoInstance)
            {
                _undoEntryText = undoEntryText;
                _undoInstance = undoInstance;
                _undoInstance.BeginUndo();
            }

            public void Dispose ()
            {
                try
                {
                    // Guards against a double Dispose, which would otherwise add an extra undo
                    // break and set the label again.
                    if (_isDisposed)
                    {
                        return;
                    }
                    _isDisposed = true;
                    _undoInstance.EndUndo(_undoEntryText);
                }
                catch(Exception ex)
                {
                    OfficeLogger.Error(ex);
                }
            }
        }

        #endregion IUndo Members
    }
}
