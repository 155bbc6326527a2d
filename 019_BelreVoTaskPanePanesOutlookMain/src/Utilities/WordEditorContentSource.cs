/*
 * Finds the Word editor inside an Outlook window and waits until its document stops changing
 * before reporting content. AwaitStable starts a StabilityTrigger that repeatedly calls
 * TestWordDocumentStable, a staged check whose progress lives in a WordDocumentState. The trigger
 * then calls ConfirmWordDocumentStable, which adopts the editor and checksum if the check
 * completed and invokes the consumer's callback. Afterward, document changes update the checksum
 * and raise CheckSumChanged. Dispose stops the trigger and drops the editor reference and the
 * subscription.
 */
using System;
using BelreVo.Utilities.Office.Outlook;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Word;

#pragma warning disable 1591

namespace BelreVo.TaskPane.Panes.OutlookMain.Utilities
{
    // WordEditorContentSource shares the stable content of a Word Document.
    public class WordEditorContentSource : ContentSource
    {
        #region WordEditorContentSource Stable Content State Checker

        /// <summary>
        /// Per-check state passed back and forth through the trigger's ref argument; it holds its
        /// own editor reference and change subscription, and releases both in Dispose.
        /// </summary>
        private class WordDocumentState : IDisposable
        {
            /// <summary>
            /// Stages move from Inited to LookingForWordWindow, then CheckingDocumentLoaded, then
            /// Complete; Invalid ends the check without a usable document.
            /// </summary>
            public enum CheckingStage
            {
                Invalid = 0,
                Inited,
                LookingForWordWindow,
                CheckingDocumentLoaded,
                Complete
            }

            public CheckingStage Stage;
            /// <summary>
            /// Attempt counter, reset to 0 when the stage changes and whenever the checksum
            /// changes.
            /// </summary>
            public int Counter;

            // Document state
            public WordEditor DetectedWordEditor;
            public Action<object, WordEditorViewModel.DocumentChangedEventArgs> OnDocumentChanged;
            public string ContentCheckSum;
            /// <summary>
            /// Milliseconds, from DateTime.Now ticks divided by 10000, at which the checksum was
            /// last seen to change.
            /// </summary>
            public long ContentCheckSumUpdateTime;

            /// <summary>
            /// Number of checks allowed in CheckingDocumentLoaded before the 250 ms quiet period is
            /// reached; the count restarts when the checksum changes.
            /// </summary>
            public const int DocumentStabilityMaxRetries = 50;

            private bool _disposed;
            public bool Disposed => _disposed;

            public WordDocumentState()
            {
                _disposed = false;
            }

            #region Dispose Pattern

            public void Dispose()
            {
                if (_disposed)
                {
                    return;
                }

                if (DetectedWordEditor != null)
                {
                    if (OnDocumentChanged != null)
                    {
                        // Removes the same OnDocumentChanged.Invoke handler that was added, which
                        // matches because the delegates share one target and method.
                        DetectedWordEditor.ViewModel.DocumentChanged -= OnDocumentChanged.Invoke;
                    }

                    DetectedWordEditor.ReleaseRef();
                    DetectedWordEditor = null;
                }

                OnDocumentChanged = null;
                _disposed = true;
            }
            #endregion
        }

        // We can't release a word window editor until we have finished, since sometimes the word
        // editor is still loading or it is loaded but empty while the textrange is not null.
        private BelreVo.TaskPane.Lib.StabilityTrigger _stabilityTrigger;
        private ContentSourceConfirmationFunc _stabilityConfirmedFunc;
        private readonly OutlookWindowRef _parentWindowRef;

        /// <summary>
        /// Every path that ends in Complete or Invalid returns true, except the missing-parent
        /// case, which returns false and is reported as Invalid on the following call. Other paths
        /// return false to be called again. A new state is created on the first call and stored
        /// back through lastState.
        /// </summary>
        private bool TestWordDocumentStable(ref IDisposable lastState)
        {
            // Can return true early if we can't find the Word Window, of if we found the WordWindow and we have no document contents.
            var state = lastState as WordDocumentState;
            if (state == null)
            {
                state = new WordDocumentState();
                state.Stage = WordDocumentState.CheckingStage.Inited;
                lastState = state;
            }

            if (state.Stage == WordDocumentState.CheckingStage.Invalid || state.Stage == WordDocumentState.CheckingStage.Complete)
            {
                // Skip out early.
                return true;
            }

            // Once the parent window is known, Inited moves on to LookingForWordWindow within the
            // same call.
            if (state.Stage == WordDocumentState.CheckingStage.Inited)
            {
                if (_parentWindowRef == null)
                {
                    state.Stage = WordDocumentState.CheckingStage.Invalid;
                    return false;
                }

                state.Stage = WordDocumentState.CheckingStage.LookingForWordWindow;
                state.Counter = 0;
            }

            if (state.Stage == WordDocumentState.CheckingStage.LookingForWordWindow)
            {
                // Since a standard Atlas window was getting detected as a Word Editor
                // window, we were having null or invalid contents associated with the
                // Word Editor when the Atlas window was being loaded.  To fix this,
                // let's explicitly check for a Word Editor or Explorer window ref type
                // here.
                var detectedWindowRef = OutlookWindowDetector.GetEditorWindow(_parentWindowRef.Handle);
                if (detectedWindowRef != null
                    && detectedWindowRef.Type != OutlookHandleType.WordInspector
                    && detectedWindowRef.Type != OutlookHandleType.WordExplorer)
                {
                    TPLogger.Error("Didn't get back an inspector or explorer word editor.");
                    detectedWindowRef = null;
                }
                // Counter counts failed lookups: calls 1 to 10 return false to retry, and the
                // 11th, with Counter at 11, marks the check Invalid.
                if (detectedWindowRef == null)
                {
                    state.Counter += 1;
                    if (state.Counter > 10)
                    {
                        state.Stage = WordDocumentState.CheckingStage.Invalid;
                        return true;
                    }

                    // Word Window must not have opened yet.
                    return false;
                }

                var wordEditor = GetWordEditor(detectedWindowRef);
                if (wordEditor == null)
                {
                    TPLogger.Error("Unable to create word editor wrapper.");
                    state.Stage = WordDocumentState.CheckingStage.Invalid;
                    return true;
                }

                // Word Window Found
                var wordDocument = wordEditor.ViewModel.WordDocument;

                // Although, word document can never be null, we don't use this constraint anywhere in our code
                state.ContentCheckSum = null;
                // Records the checksum and time as of discovery; the handler below moves both
                // forward whenever the document reports a different checksum, and the quiet period
                // is measured from that time.
                if (wordDocument != null)
                {
                    state.ContentCheckSum = wordDocument.CheckSum;
                }
                state.ContentCheckSumUpdateTime = DateTime.Now.Ticks / 10000;

                state.OnDocumentChanged = (sender, args) =>
                {
                    if (state.Disposed)
                    {
                        return;
                    }

                    // A change that reports the same non-empty checksum is ignored, so only real
                    // content changes restart the quiet period.
                    if (!string.IsNullOrEmpty(state.ContentCheckSum) && 0 == string.CompareOrdinal(state.ContentCheckSum, args.Document.CheckSum))
                    {
                        return;
                    }
                    state.ContentCheckSumUpdateTime = DateTime.Now.Ticks / 10000;
                    state.ContentCheckSum = args.Document.CheckSum;
                };
                // The state keeps this reference until its Dispose releases it.
                state.DetectedWordEditor = wordEditor;  // Holding reference to word editor.
                state.DetectedWordEditor.ViewModel.DocumentChanged += state.OnDocumentChanged.Invoke;

                state.Stage = WordDocumentState.CheckingStage.CheckingDocumentLoaded;
                state.Counter = 0;

                // Returns false so the quiet-period check begins on the next call rather than at
                // once.
                return false; // Await next check.
            }

            if (state.Stage == WordDocumentState.CheckingStage.CheckingDocumentLoaded)
            {
                // The document counts as settled after at least 250 ms with no checksum change;
                // for example, a change at 1000 ms lets a check at 1250 ms or later go on to
                // compare checksums.
                if (DateTime.Now.Ticks / 10000 >= state.ContentCheckSumUpdateTime + 250)
                {
                    var wordDocument = state.DetectedWordEditor.ViewModel.WordDocument;
                    if (wordDocument == null || wordDocument.Text == null)
                    {
                        state.Stage = WordDocumentState.CheckingStage.Invalid;
                        return true;
                    }

                    // If the document's checksum now differs from the recorded one, the quiet
                    // period and the retry count both restart.
                    if (0 != string.CompareOrdinal(wordDocument.CheckSum, state.ContentCheckSum))
                    {
                        state.ContentCheckSum = wordDocument.CheckSum;
                        state.ContentCheckSumUpdateTime = DateTime.Now.Ticks / 10000;
                        state.Counter = 0;

                        // Wait for a little bit more for the document to update.
                        return false;
                    }

                    state.Stage = WordDocumentState.CheckingStage.Complete;
                    return true;
                }
                // Before 250 ms have passed, each call counts toward DocumentStabilityMaxRetries;
                // on the 50th such call with no checksum change in between, the check gives up as
                // Invalid.
                state.Counter += 1;
                if (state.Counter < WordDocumentState.DocumentStabilityMaxRetries)
                {
                    // Wait for a little bit more for the document to update.
                    return false;
                }
                state.Stage = WordDocumentState.CheckingStage.Invalid;
                return true;
            }

            return false;   // Await Next Check;
        }

        /// <summary>
        /// Runs when the trigger finishes. Only a Complete check sets the checksum and the editor;
        /// any other stage leaves CheckSum null, so Valid is false and Text is null.
        /// </summary>
        private void ConfirmWordDocumentStable(ref IDisposable lastState)
        {
            var state = lastState as WordDocumentState;
            if (state == null)
            {
                return;
            }

            if (state.Stage == WordDocumentState.CheckingStage.Complete)
            {
                _contentCheckSum = state.ContentCheckSum;
                _wordEditor = state.DetectedWordEditor;
                // Takes a reference separate from the one the state holds, so releasing the state
                // does not leave this source without its editor; Dispose releases this one.
                _wordEditor.AddRef();
                _wordEditor.ViewModel.DocumentChanged += WordEditor_OnWordDocumentChanged;
            }
            else
            {
                _contentCheckSum = null;
            }

            if (_stabilityConfirmedFunc != null)
            {
                _stabilityConfirmedFunc.Invoke(this);
            }
        }

        #endregion

        #region Content Source

        private string _contentCheckSum;
        /// <summary>
        /// Set by ConfirmWordDocumentStable and afterward by each document change event.
        /// </summary>
        public override string CheckSum => _contentCheckSum; // The value determined on stability check.

        private WordEditor _wordEditor;

        public override bool Stable
        {
            get
            {
                // Reports stable before AwaitStable has been called and again once the trigger
                // stops running.
                return _stabilityTrigger == null || !_stabilityTrigger.Running;
            }
        }

        public override string Text
        {
            get
            {
                if (!Valid)
                {
                    return null;
                }

                // Text is read from the live document on each access, not captured when stability
                // was confirmed.
                return _wordEditor.ViewModel.WordDocument.Text;
            }
        }

        /// <summary>
        /// Requires a confirmed checksum and an editor with a view model and a document; a failed
        /// stability check leaves it false.
        /// </summary>
        public override bool Valid
        {
            get
            {
                if (_contentCheckSum == null)
                {
                    return false;
                }

                if (_wordEditor == null)
                {
                    return false;
                }

                if (_wordEditor.ViewModel == null)
                {
                    return false;
                }

                if (_wordEditor.ViewModel.WordDocument == null)
                {
                    return false;
                }

                return true;
            }
        }

        public WordEditorContentSource(OutlookWindowRef parentWindowRef)
        {
            _parentWindowRef = parentWindowRef;
        }

        /// <summary>
        /// Returns null unless the window is a Word inspector or a Word explorer; otherwise builds
        /// a new editor wrapper with document and paint binding turned on.
        /// </summary>
        private WordEditor GetWordEditor(OutlookWindowRef windowRef)
        {
            if (windowRef == null)
            {
                return null;
            }

            if (windowRef.Type != OutlookHandleType.WordInspector && windowRef.Type != OutlookHandleType.WordExplorer)
            {
                return null;
            }

            // Prepare WordEditorViewModel, WordEditorBinding and WordEditor for this window.
            var viewModel = new WordEditorViewModel();

            var binding = new WordEditorBinding()
            {
                BindDocument = true,
                BindPaintEvents = true
            };

            return new WordEditor(windowRef.Handle, binding, viewModel);
        }

        public override void AwaitStable(ContentSourceConfirmationFunc stabilityConfirmedFunc)
        {
            _stabilityConfirmedFunc = stabilityConfirmedFunc;

            // The trigger calls TestWordDocumentStable and then ConfirmWordDocumentStable, which
            // invokes the callback stored above.
            _stabilityTrigger = new BelreVo.TaskPane.Lib.StabilityTrigger(TestWordDocumentStable, ConfirmWordDocumentStable, 100);
            _stabilityTrigger.Start();
        }

        public override ContentView GetView()
        {
            // The view takes its own reference on the editor, so this source and the view can be
            // released separately.
            return new WordEditorContentView(_wordEditor);
        }

        /// <summary>
        /// Stops a running trigger before disposing it, then unsubscribes and releases the editor
        /// reference taken on confirmation.
        /// </summary>
        public override void Dispose()
        {
            if (_stabilityTrigger != null)
            {
                if (_stabilityTrigger.Running)
                {
                    _stabilityTrigger.Stop();
                }

                _stabilityTrigger.Dispose();
                _stabilityTrigger = null;
            }

            if (_wordEditor != null)
            {
                _wordEditor.ViewModel.DocumentChanged -= WordEditor_OnWordDocumentChanged;
                _wordEditor.ReleaseRef();
                _wordEditor = null;
            }
        }

        private void WordEditor_OnWordDocumentChanged(object sender, WordEditorViewModel.DocumentChangedEventArgs args)
        {
            // Keeps CheckSum current after stability and notifies CheckSumChanged subscribers of
            // the new value.
            _contentCheckSum = args.Document.CheckSum;

            OnCheckSumChangedHandler(new CheckSumChangedEventArgs(args.Document.CheckSum));
        }

        #endregion
    }
}
