/*
 * Turns Word selection changes into a current query and a selection context for the task pane.
 * ConnectToApplication subscribes to a Word active-object monitor. Each SelectionChanged
 * notification reaches OnBufferSelectionChanged, which defers while Word is busy, ignores repeats
 * of the current selection, and otherwise calls SetCurrentQueryAndCurrentSelectionContext to
 * classify the selection and alert listeners. DisconnectFromApplication detaches and disposes the
 * monitor and the retry timer.
 */
using System;
using BelreVo.Utilities.Office;
using BelreVo.Utilities.Office.Word;

namespace BelreVo.TaskPane.Lib.Word
{
    public sealed class WordContextManager : ContextCollectionManagerBase
    {
        /// <summary>
        /// Backing field for CurrentQuery. A null value here is replaced lazily by a default parser
        /// on the next read.
        /// </summary>
        private BaseFormulaParser _currentQuery;

        /// <summary>
        /// Every call starts from a reset state, so a selection that matches no case below keeps
        /// the Unknown context and a default query. Listeners are alerted after the fields are set,
        /// and PrevSelectionArgs is only updated when nothing throws.
        /// </summary>
        protected override void SetCurrentQueryAndCurrentSelectionContext(SelectionChangedEventArgs e)
        {
            try
            {
                // Through the lazy getter, this makes the next read of CurrentQuery return a new
                // parameterless ActiveFieldFormulaParser rather than null.
                CurrentQuery = null;
                CurrentSelectionContext = ContextSelectionType.Unknown;
                CurrentSelectionInfo = e.SelectionInfo;

                WordActiveObjectSelectionInfo activeObjectInfo;

                switch (e.SelectionInfo.Type)
                {
                    // None and NaSelection both map to the None context, not Unknown.
                    case OfficeSelectionType.None:
                    case OfficeSelectionType.NaSelection:
                        CurrentSelectionContext = ContextSelectionType.None;
                        break;
                    case OfficeSelectionType.ActiveObject:
                        activeObjectInfo = e.SelectionInfo as WordActiveObjectSelectionInfo;
                        if (activeObjectInfo != null)
                        {
                            // Only an active field gets a real parser. Any other active object
                            // leaves the context at Unknown.
                            var activeFieldSelection = activeObjectInfo.SelectedObject as ActiveFieldSelection;
                            if (activeFieldSelection != null)
                            {
                                CurrentQuery = new ActiveFieldFormulaParser(activeFieldSelection);
                                CurrentSelectionContext = ContextSelectionType.AuditFormula;
                            }
                        }
                        break;
                    case OfficeSelectionType.ActiveGraph:
                        activeObjectInfo = e.SelectionInfo as WordActiveObjectSelectionInfo;
                        // The graph case sets the context but does not build a query, so
                        // CurrentQuery stays the default parser.
                        if (activeObjectInfo != null && activeObjectInfo.SelectedObject is ActiveGraphSelection)
                        {
                            CurrentSelectionContext = ContextSelectionType.ActiveGraph;
                        }
                        break;
                    case OfficeSelectionType.LinkedItem:
                        activeObjectInfo = e.SelectionInfo as WordActiveObjectSelectionInfo;
                        if (activeObjectInfo != null)
                        {
                            if (activeObjectInfo.SelectedObject is WordLinkedItemSelection)
                            {
                                CurrentSelectionContext = ContextSelectionType.LinkedItem;
                            }
                            else
                            {
                                // A LinkedItem selection whose object has the wrong type is logged
                                // and keeps the Unknown context. It is still reported to listeners
                                // below.
                                TPLogger.Error("Active object isn't of type WordLinkedItemSelection.");
                            }
                        }
                        break;
                }

                // Runs after every classification, including Unknown and None, so listeners can
                // clear stale state.
                AlertContextChanged(e);
                PrevSelectionArgs = e;
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Allows the context collection to initially start monitoring selection changes and process the
        /// currently selected context.
        /// </summary>
        protected override void ConnectToApplication()
        {
            // When Word is not available, no monitor is created and SelectionMonitor stays as it
            // was.
            if (!AppDependentObjectFactory.IsAppAvailable)
                return;

            try
            {
                SelectionMonitor = AppDependentObjectFactory.NewWordActiveObjectMonitor();
                // Selection events are routed through the base handler OnContextCollectionChanged,
                // not straight to OnBufferSelectionChanged.
                SelectionMonitor.SelectionChanged += OnContextCollectionChanged;
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Allows the context collection to stop self monitoring selection changes and stop processing the
        /// currently selected context.
        /// </summary>
        protected override void DisconnectFromApplication()
        {
            try
            {
                if (SelectionMonitor != null)
                {
                    // The handler is removed before Dispose so a late event cannot reach this
                    // manager. Setting SelectionMonitor to null makes a second disconnect skip
                    // this block.
                    SelectionMonitor.SelectionChanged -= OnContextCollectionChanged;
                    SelectionMonitor.Dispose();
                    SelectionMonitor = null;
                }

                // Any pending busy-retry is also cancelled, so no deferred selection is processed
                // after disconnecting.
                DisposeRefreshRetryTimer(ref _selectionChangedRetryTimer);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Where the Selection monitor is called in sub-class object that raises the selection changed event.
        /// </summary>
        public override void OnBufferSelectionChanged(Object sender, SelectionChangedEventArgs e)
        {
            try
            {
                // While Word reports itself busy, the event is handed to the retry mechanism
                // instead of querying the selection now.
                if ((Globals.WordApplication != null) && (Globals.WordApplication.AppIsBusy))
                {
                    DoSelectionChangedRefreshRetry(sender, e);
                    return;
                }

                // A selection equal to the last one processed is dropped, so listeners are not
                // alerted twice for the same selection.
                if ((e.SelectionInfo != null) && e.SelectionInfo.IsSameAs(CurrentSelectionInfo))
                {
                    return;
                }

                SetCurrentQueryAndCurrentSelectionContext(e);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        public override BaseFormulaParser CurrentQuery
        {
            // Never returns null. Reading while the field is null creates and caches a
            // parameterless ActiveFieldFormulaParser.
            get { return _currentQuery ?? (_currentQuery = new ActiveFieldFormulaParser()); }
            protected set { _currentQuery = value; }
        }
    }
}
