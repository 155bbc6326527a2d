/*
 * Forwards PowerPoint slide-insertion, shape, link and Excel-availability requests to one wrapped
 * global object, so callers depend on the small shim interfaces instead of that object. Each
 * method is a pass-through inside a try/catch. Most failures are wrapped in
 * InvalidOperationException naming the forwarded call, with the original kept as the inner
 * exception. The two insert-slides methods that take a target presentation let the
 * no-active-presentation, presentation-not-found and slide-not-found exceptions through unchanged
 * and turn argument errors into InvalidArgumentPrimitiveException. File-byte reads let IOException
 * through. No state is held beyond the wrapped object, so calls may come in any order.
 */
using DMInterfaces.Pitchbook;
using DMInterfaces.Pitchbook.Models.PrimitivesApi;
using BelreVo.OiRemote.Shims.Interfaces;
using BelreVo.Utilities.Office.PowerPoint.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace BelreVo.OiRemote.Shims.Services
{
    /// <summary>
    /// A shim for DMPresLinkPPT (Pitchbook PowerPoint Insert & Link) that wraps the underlying interface IDMPreslinkPptPitchbookiGlobal.
    /// This abstraction allows decoupling primitive implementations from the underlying Pitchbook library.
    /// </summary>
    internal class DmPowerPointShim : IDMPowerPointShim, IDMInsertPowerPointSlidesShim, IPresentationRefreshShapeLinksShim, IPresentationSwitchSmartComponentShim, IPresLinkFileContentsShim
    {
        /// <summary>
        /// Set once in the constructor and never null afterwards; every member forwards to it.
        /// </summary>
        private readonly IDMPreslinkPptPitchbookiGlobal _iGlobal;

        public DmPowerPointShim(IDMPreslinkPptPitchbookiGlobal iGlobal)
        {
            // Rejecting null here means no forwarding method needs its own null check.
            _iGlobal = iGlobal ?? throw new ArgumentNullException(nameof(iGlobal));
        }

        /// <inheritdoc />
        public async Task InsertPitchbookPowerPointSlidesFromBase64Async(string pptxPresentationBase64, InsertPitchbookPowerPointSlidesOptions? options = null)
        {
            try
            {
                // Awaiting inside the try means a faulted task lands in the catch below; returning
                // the task unawaited would let the fault escape unwrapped. Unlike the other insert
                // methods, the whole options object is passed on.
                await _iGlobal.InsertPitchbookPowerPointSlidesFromBase64Async(pptxPresentationBase64, options);
            }
            catch (Exception ex)
            {
                // Wrapping here means callers see only InvalidOperationException from this method,
                // whatever the wrapped call threw.
                throw new InvalidOperationException("Failed to invoke DMPresLinkPPT.iGlobal.InsertPitchbookPowerPointSlidesFromBase64Async", ex);
            }
        }
        
        /// <inheritdoc />
        public async Task<IReadOnlyList<InsertedSlideInfo>> InsertPowerPointSlidesFromBase64Async(string pptxPresentationBase64, InsertSlidesFromBase64PrimitiveOptions? options, string? targetPresentationFullName)
        {
            try
            {
                // Only the target slide id is taken from options; null options give a null slide
                // id, and a null target name is forwarded as is.
                return await _iGlobal.InsertPowerPointSlidesFromBase64Async(pptxPresentationBase64, options?.TargetSlideId, targetPresentationFullName);
            }
            catch (PowerPointNoActivePresentationException)
            {
                throw; // Rethrow to let the primitive handle it with specific error code
            }
            catch (PowerPointPresentationNotFoundException)
            {
                throw; // Rethrow to let the primitive handle it with specific error code
            }
            catch (PowerPointSlideNotFoundException)
            {
                throw; // Rethrow to let the primitive handle it with specific error code
            }
            catch (ArgumentException ex)
            {
                // ArgumentNullException and other ArgumentException subclasses also land here,
                // because this clause is checked before the general one; the message is kept and
                // the original becomes the inner exception.
                throw new InvalidArgumentPrimitiveException(ex.Message, ex);
            }
            catch (Exception ex)
            {
                throw new InvalidOperationException("Failed to invoke DMPresLinkPPT.iGlobal.InsertPowerPointSlidesFromBase64Async", ex);
            }
        }

        /// <inheritdoc />
        public async Task<IReadOnlyList<InsertedSlideInfo>> InsertPowerPointSlidesFromBase64WithSourceFormattingAsync(string pptxPresentationBase64, InsertSlidesFromBase64PrimitiveOptions? options, string? targetPresentationFullName)
        {
            try
            {
                // Same flow and exception mapping as the plain insert above; only the forwarded
                // call differs.
                return await _iGlobal.InsertPowerPointSlidesFromBase64WithSourceFormattingAsync(pptxPresentationBase64, options?.TargetSlideId, targetPresentationFullName);
            }
            catch (PowerPointNoActivePresentationException)
            {
                throw; // Rethrow to let the primitive handle it with specific error code
            }
            catch (PowerPointPresentationNotFoundException)
            {
                throw; // Rethrow to let the primitive handle it with specific error code
            }
            catch (PowerPointSlideNotFoundException)
            {
                throw; // Rethrow to let the primitive handle it with specific error code
            }
            catch (ArgumentException ex)
            {
                throw new InvalidArgumentPrimitiveException(ex.Message, ex);
            }
            catch (Exception ex)
            {
                throw new InvalidOperationException("Failed to invoke DMPresLinkPPT.iGlobal.InsertPowerPointSlidesFromBase64WithSourceFormattingAsync", ex);
            }
        }

        /// <inheritdoc />
        public IEnumerable<IPowerPointShapeInfo> GetSelectedShapes()
        {
            try
            {
                return _iGlobal.GetSelectedShapes();
            }
            catch (Exception ex)
            {
                throw new InvalidOperationException("Failed to invoke DMPresLinkPPT.iGlobal.GetSelectedShapes", ex);
            }
        }

        /// <inheritdoc />
        public ExcelProcessState GetExcelAvailability()
        {
            try
            {
                return _iGlobal.GetExcelAvailability();
            }
            catch (Exception ex)
            {
                throw new InvalidOperationException("Failed to invoke DMPresLinkPPT.iGlobal.GetExcelAvailability", ex);
            }
        }

        /// <inheritdoc />
        public RefreshShapeLinksResult UpdateLinkItemsForOIRemote(ShapeRef[] shapes, RefreshShapeLinksOptions options)
        {
            try
            {
                // The exception text uses the name RefreshShapeLinks for this call, not the
                // forwarded method's name.
                return _iGlobal.UpdateLinkItemsForOIRemote(shapes, options);
            }
            catch (Exception ex)
            {
                throw new InvalidOperationException("Failed to invoke DMPresLinkPPT.iGlobal.RefreshShapeLinks", ex);
            }
        }

        /// <inheritdoc />
        public ShapeRef[] PerformSwitchSmartComponent(ShapeRef shape, string selectedComponent)
        {
            try
            {
                // The interface method PerformSwitchSmartComponent maps to SwitchSmartComponent on
                // the wrapped object; the returned shape references come back unchanged.
                return _iGlobal.SwitchSmartComponent(shape, selectedComponent);
            }
            catch (Exception ex)
            {
                throw new InvalidOperationException("Failed to invoke DMPresLinkPPT.iGlobal.SwitchSmartComponent", ex);
            }
        }

        /// <inheritdoc />
        public PresLinkFileContent[] GetPresLinkInfoForShape(ShapeRef shapeRef, string openPresentationId)
        {
            try
            {
                return _iGlobal.GetPresLinkInfoForShape(shapeRef, openPresentationId);
            }
            catch (Exception ex)
            {
                throw new InvalidOperationException("Failed to invoke DMPresLinkPPT.iGlobal.GetPresLinkInfoForShape", ex);
            }
        }

        /// <summary>
        /// IOException is rethrown with its stack intact so callers can tell file-access failures
        /// from other errors, which are wrapped.
        /// </summary>
        public byte[] ReadPresLinkFileBytes(string folderPath, string fileName, string fileUID)
        {
            try
            {
                return _iGlobal.ReadPresLinkFileBytes(folderPath, fileName, fileUID);
            }
            catch (System.IO.IOException)
            {
                throw;
            }
            catch (Exception ex)
            {
                throw new InvalidOperationException("Failed to invoke DMPresLinkPPT.iGlobal.ReadPresLinkFileBytes", ex);
            }
        }
    }
}
