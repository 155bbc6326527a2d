/*
 * Turns an active-object selection into a refresh request. RefreshActiveObject switches on the
 * selection's type, and each handler creates an in-process event from the same class ID, sets an
 * action ID and any identifying properties, and posts the event to the director. A linked item is
 * first either cut and pasted back onto its slide or simply selected, and the clipboard is cleared
 * afterwards. Handler errors are logged rather than thrown, and selection types without a case are
 * ignored.
 */
using System;
using System.Windows;

using BelreVo.Interop.CoiDirector;
using BelreVo.Interop.CoiEvent;
using BelreVo.Utilities.Atlas;

namespace BelreVo.Utilities.Office.PowerPoint
{
    public static class ActiveObjectRefresher
    {
        /// <summary>
        /// The class ID is computed once from the interop class and shared by every handler.
        /// </summary>
        private static readonly Guid CLSID_CoiEventImpl = typeof(CoiEventImplClass).GUID;

        public static void RefreshActiveObject(IActiveObjectSelection activeObjectSelection, ICoiDirectorInternal coiDirector)
        {
            switch (activeObjectSelection.Type)
            {
                case ActiveObjectSelectionType.PptActiveField:
                    RefreshActiveField(activeObjectSelection as ActiveFieldSelection, coiDirector);
                    break;
                case ActiveObjectSelectionType.PptActiveGraph:
                    RefreshActiveGraph(activeObjectSelection as ActiveGraphSelection, coiDirector);
                    break;
                case ActiveObjectSelectionType.LinkedItem:
                    RefreshLinkedItem(activeObjectSelection as PowerPointLinkedItemSelection, coiDirector);
                    break;
                case ActiveObjectSelectionType.LinkedSlide:
                    // A linked-slide refresh takes no data from the selection; the event carries
                    // only its action ID.
                    RefreshLinkedSlide(coiDirector);
                    break;
            }
        }

        private static void RefreshActiveGraph(ActiveGraphSelection activeGraphSelection, ICoiDirectorInternal coiDirector)
        {
            try
            {
                var coiEvent = CoCreateInstanceInProc.Create<ICoiEvent>(CLSID_CoiEventImpl);
                // If creation returns null, nothing is posted, but the info message below is still
                // logged.
                if (coiEvent != null)
                {
                    coiEvent.ActionID = "Graph.RefreshAgFromCoiEvent";
                    coiEvent.SetProperty("SHAPENAME", activeGraphSelection.AGShape.Name);
                    // The slide is identified by its ID rather than its position, so the request
                    // does not depend on slide order.
                    coiEvent.SetProperty("SLIDEID", activeGraphSelection.SlideID);
                    coiDirector.PostCoiEvent(coiEvent);
                }

                OfficeLogger.Info("ActiveFieldRefreshed");
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
        }

        private static void RefreshActiveField(ActiveFieldSelection af, ICoiDirectorInternal coiDirector)
        {
            try
            {
                var coiEvent = CoCreateInstanceInProc.Create<ICoiEvent>(CLSID_CoiEventImpl);
                if (coiEvent != null)
                {
                    coiEvent.ActionID = "AF.PPTRefreshAFByGUID";
                    coiEvent.SetProperty("GUID", af.Guid);
                    coiDirector.PostCoiEvent(coiEvent);
                    // Unlike the other handlers, this one logs only when an event was actually
                    // posted.
                    OfficeLogger.Info("ActiveFieldRefreshed");
                }
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
        }

        private static void RefreshLinkedItem(PowerPointLinkedItemSelection linkedItemSelection, ICoiDirectorInternal coiDirector)
        {
            try
            {
                var coiEvent = CoCreateInstanceInProc.Create<ICoiEvent>(CLSID_CoiEventImpl);
                if (coiEvent != null)
                {
                    coiEvent.ActionID = "RalroMexPowerPoint.UpdateShape";
                    try
                    {
                        // The event is posted only after this step. If the cut, paste or select
                        // throws, the inner catch logs the error and nothing is posted.
                        if (linkedItemSelection.IsShapeInBadState())
                        {
                            // Cut puts the shape on the system clipboard, and Paste adds it from
                            // there back to the same slide.
                            linkedItemSelection.LinkedItemShape.Cut();
                            linkedItemSelection.GetSlide.Shapes.Paste();
                        }
                        else
                        {
                            linkedItemSelection.SelectShape();
                        }

                        coiDirector.PostCoiEvent(coiEvent);
                    }
                    catch (Exception ex)
                    {
                        OfficeLogger.Error(ex);
                    }
                }

                OfficeLogger.Info("LinkedItemRefreshed");
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }

            // This runs outside both try blocks, so the clipboard is cleared after every
            // linked-item refresh, whichever branch ran and even when posting failed.
            SafelyTryClearingClipboard();
        }

        private static void RefreshLinkedSlide(ICoiDirectorInternal coiDirector)
        {
            try
            {
                var coiEvent = CoCreateInstanceInProc.Create<ICoiEvent>(CLSID_CoiEventImpl);
                if (coiEvent != null)
                {
                    coiEvent.ActionID = "RalroMexPowerPoint.UpdateSlides";
                    coiDirector.PostCoiEvent(coiEvent);
                }

                OfficeLogger.Info("LinkedSlideRefreshed");
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
        }

        /// <summary>
        /// Clipboard errors are logged here so they cannot escape from RefreshLinkedItem.
        /// </summary>
        private static void SafelyTryClearingClipboard()
        {
            try
            {
                Clipboard.Clear();
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
        }
    }
}
