/*
 * Keeps a snapshot of the document's references, read from a reference manager as a raw string
 * array and a resolved string array. It polls every two seconds on the dispatcher to keep the
 * snapshot current. A refresh that succeeds and yields a collection unequal to the previous one
 * replaces the snapshot and raises ReferencesChanged. A failed read leaves the old snapshot in
 * place. The service can also post an event asking the director to open the reference manager's
 * editor.
 */
using log4net;
using System;
using System.Collections.Generic;
using System.ComponentModel.Composition;
using System.Diagnostics.Contracts;
using System.Runtime.InteropServices;
using System.Windows.Threading;
using BelreVo.Interop.CoiDirector;

namespace BelreVo.Platform.Application.ICS.Coi.Referencing
{
    [Export(typeof(IDocumentReferenceService))]
    sealed partial class ReferenceManagerService
        : IDocumentReferenceService
        , IDisposable
    {
        private static readonly ILog Log = LogManager.GetLogger(typeof(ReferenceManagerService));
        private const Int32 PollInterval = 2000; // in ms

        private readonly ICoiDirectorInternal _coiDirector;
        private readonly DispatcherTimer _poller;
        private DocumentReferenceCollection _refs;

        /// <summary>
        /// The empty delegate lets RefreshReferences raise the event without checking for null.
        /// </summary>
        public event EventHandler ReferencesChanged = delegate { };

        public DocumentReferenceCollection References {
            get {
                var refs = _refs;
                Contract.Ensures(refs != null);
                return refs;
            }
        }

        [ImportingConstructor]
        public ReferenceManagerService(ICoiDirectorInternal coiDirector) {
            Contract.Requires(coiDirector != null);
            _coiDirector = coiDirector;
            // Loads a first snapshot before polling begins. The timer's ticks run on the
            // dispatcher of the thread that created it.
            RefreshReferences();

            _poller = new DispatcherTimer();
            _poller.Interval = TimeSpan.FromMilliseconds(PollInterval);
            _poller.Tick += (s, e) => RefreshReferences();
            _poller.Start();
        }

        public void Dispose() {
            // Stopping the timer ends polling, so ticks raise no further ReferencesChanged events.
            _poller.Stop();
        }
        
        private void RefreshReferences() {
            var prev = _refs;
            DocumentReferenceCollection refs;
            // Failed reads, and results equal to the previous snapshot under Object.Equals, change
            // nothing, so subscribers rebuild only when something has changed.
            if (TryGetReferences(out refs) && !Object.Equals(prev, refs)) {
                _refs = refs;
                ReferencesChanged(this, EventArgs.Empty);
            }
        }

        private Boolean TryGetReferences(out DocumentReferenceCollection references) {
            var refmgr = TryCreateReferenceManager();
            if (refmgr == null) {
                Log.Error("Could not retrieve references; reference manager creation failed");
                references = DocumentReferenceCollection.Empty;
                return false;
            }

            try {
                String[] rawData = (String[])refmgr.GetAll();
                String[] resolvedData = (String[])refmgr.GetAllAndResolveRefValue();
                // Both arrays hold flat triples of name, value and description, and the two must
                // line up. For example, six entries give two references, read at indexes 0 and 3.
                if (rawData.Length != resolvedData.Length || (rawData.Length % 3) != 0) {
                    Log.Error("Reference manager value arrays do not match the expected format");
                    references = DocumentReferenceCollection.Empty;
                    return false;
                }

                var dict = new Dictionary<String, DocumentReferenceValue>();
                // A triple is logged and skipped, without failing the whole read, if its names or
                // descriptions differ between the two arrays, or if it has an empty name or a null
                // field.
                for (Int32 i = 0; i < rawData.Length; i += 3) {
                    if (rawData[i + 0] != resolvedData[i + 0]) {
                        Log.ErrorFormat("Reference names do not match; '{0}' vs '{1}'", rawData[i + 0], resolvedData[i + 0]);
                        continue;
                    }
                    if (rawData[i + 2] != resolvedData[i + 2]) {
                        Log.ErrorFormat("Reference descriptions do not match; '{0}' vs '{1}'", rawData[i + 2], resolvedData[i + 2]);
                        continue;
                    }

                    String name = rawData[i + 0];
                    String rawValue = rawData[i + 1];
                    String resolvedValue = resolvedData[i + 1];
                    String description = rawData[i + 2];
                    if (String.IsNullOrEmpty(name) || rawValue == null || resolvedValue == null || description == null) {
                        Log.ErrorFormat("Invalid reference: Name: {0}, Value: {1}, Resolved Value: {2}, Description: {3}", name, rawValue, resolvedValue, description);
                        continue;
                    }

                    // A repeated name overwrites the earlier entry, so the last triple for a name
                    // wins.
                    dict[name] = new DocumentReferenceValue(rawValue, resolvedValue, description);
                }

                references = new DocumentReferenceCollection(dict);
                return true;
            }
            catch (Exception e) {
                Log.Error("Failed to retrieve references from reference manager", e);
                references = DocumentReferenceCollection.Empty;
                return false;
            }
        }

        public void LaunchEditor() {
            try {
                // Asks the director to show the editor through an event whose action id names the
                // reference manager widget. Only COM failures are caught and logged; other
                // exceptions propagate.
                var evt = (ICoiEvent)new BelreVo.Interop.CoiEvent.CoiEventImplClass();
                evt.ActionID = "Widgets.ReferenceManager";
                _coiDirector.PostCoiEvent(evt);
            }
            catch (COMException e) {
                Log.Error("Failed to launch reference manager UI", e);
            }
        }
    }
}
