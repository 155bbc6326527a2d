using DMInterfaces.Pitchbook;
using DMInterfaces.Pitchbook.Models.PrimitivesApi;
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation;
using BelreVo.OiRemote.Shims.Interfaces;
using BelreVo.Utilities.Office.PowerPoint.Exceptions;
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Threading.Tasks;

namespace BelreVo.OiRemote.Shims.Services
{
    /// <summary>
    /// Shim implementation that wraps DMInterfaces.Pitchbook.IDMPreslinkPptPitchbookiGlobal.
    /// This encapsulates all calls to the DM interface so it can be mocked for testing
    /// without requiring references to DM.DLL or RM.DLL.
    /// </summary>
    [ExcludeFromCodeCoverage] // Shim methods use DM and RM DLLs for data manipulation that cannot be mocked
    public class DMInsertPowerPointSlidesShim : IDMInsertPowerPointSlidesShim
    {
        private readonly IDMPreslinkPptPitchbookiGlobal _iGlobal;

        /// <summary>
        /// Initializes a new instance of the DMInsertPowerPointSlidesShim class.
        /// </summary>
        /// <param name="iGlobal">The DMPreslinkPptPitchbookiGlobal instance (obtained from BelreVo.Controls.DMAddInDMInfo.iGlobal).</param>
        public DMInsertPowerPointSlidesShim(IDMPreslinkPptPitchbookiGlobal iGlobal)
        {
            // A null interface is rejected at construction so every later call can use the field
            // without a null check.
            _iGlobal = iGlobal ?? throw new ArgumentNullException(nameof(iGlobal));
        }

        /// <summary>
        /// Inserts Pitchbook linked PowerPoint slides from a base64-encoded PPTX blob via PreslinkPPT.
        /// </summary>
        /// <param name="pptxPresentationBase64">Base64 string of the PPTX file.</param>
        /// <param name="options">Optional insert options, including script execution priming (<see cref="InsertPitchbookPowerPointSlidesOptions.IgnoreScriptExecution"/>).</param>
        /// <exception cref="InvalidOperationException">Thrown when the DM interface call fails.</exception>
        public async Task InsertPitchbookPowerPointSlidesFromBase64Async(string pptxPresentationBase64, InsertPitchbookPowerPointSlidesOptions options = null)
        {
            // Every failure, including argument errors, is wrapped in InvalidOperationException
            // here, unlike the other insert methods, which keep PowerPoint lookup and argument
            // errors distinct.
            try
            {
                await _iGlobal.InsertPitchbookPowerPointSlidesFromBase64Async(pptxPresentationBase64, options);
            }
            catch (Exception ex)
            {
                throw new InvalidOperationException("Failed to invoke DMPresLinkPPT.iGlobal.InsertPitchbookPowerPointSlidesFromBase64Async", ex);
            }
        }

        /// <summary>
        /// Gets the selected shapes from the current PowerPoint presentation.
        /// </summary>
        /// <returns>An enumerable collection of IPowerPointShapeInfo representing the selected shapes.</returns>
        /// <exception cref="InvalidOperationException">Thrown when the DM interface call fails.</exception>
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

        /// <summary>
        /// Gets the current Excel availability state.
        /// </summary>
        /// <returns>The current Excel process state.</returns>
        /// <exception cref="InvalidOperationException">Thrown when the DM interface call fails.</exception>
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

        /// <summary>
        /// Maps failures from the interface into the primitive error model. The three PowerPoint
        /// lookup exceptions are rethrown unchanged so callers can report the specific missing
        /// item, ArgumentException becomes an invalid-argument primitive error, and anything else
        /// is wrapped in InvalidOperationException. The order matters: the specific catch clauses
        /// must stay before the general Exception clause or they would be wrapped too.
        /// </summary>
        public async Task<IReadOnlyList<InsertedSlideInfo>> InsertPowerPointSlidesFromBase64Async(string pptxPresentationBase64, InsertSlidesFromBase64PrimitiveOptions options, string targetPresentationFullName)
        {
            try
            {
                // A null options object passes a null target slide id rather than throwing, so
                // options is effectively optional here.
                return await _iGlobal.InsertPowerPointSlidesFromBase64Async(pptxPresentationBase64, options?.TargetSlideId, targetPresentationFullName);
            }
            catch (PowerPointNoActivePresentationException) { throw; }
            catch (PowerPointPresentationNotFoundException) { throw; }
            catch (PowerPointSlideNotFoundException) { throw; }
            catch (ArgumentException ex) { throw new InvalidArgumentPrimitiveException(ex.Message, ex); }
            catch (Exception ex)
            {
                throw new InvalidOperationException("Failed to invoke DMPresLinkPPT.iGlobal.InsertPowerPointSlidesFromBase64Async", ex);
            }
        }

        /// <summary>
        /// Same exception mapping as the plain insert, so both insert paths surface identical error
        /// types to callers.
        /// </summary>
        public async Task<IReadOnlyList<InsertedSlideInfo>> InsertPowerPointSlidesFromBase64WithSourceFormattingAsync(string pptxPresentationBase64, InsertSlidesFromBase64PrimitiveOptions options, string targetPresentationFullName)
        {
            try
            {
                return await _iGlobal.InsertPowerPointSlidesFromBase64WithSourceFormattingAsync(pptxPresentationBase64, options?.TargetSlideId, targetPresentationFullName);
            }
            catch (PowerPointNoActivePresentationException) { throw; }
            catch (PowerPointPresentationNotFoundException) { throw; }
            catch (PowerPointSlideNotFoundException) { throw; }
            catch (ArgumentException ex) { throw new InvalidArgumentPrimitiveException(ex.Message, ex); }
            catch (Exception ex)
            {
                throw new InvalidOperationException("Failed to invoke DMPresLinkPPT.iGlobal.InsertPowerPointSlidesFromBase64WithSourceFormattingAsync", ex);
            }
        }

        /// <summary>
        /// Invokes the internal DMPresLinkPPT.iGlobal.RefreshShapeLinks method.
        /// </summary>
        /// <param name="shapes">An array of Shape Ref objects to be refreshed.</param>
        /// <param name="options">An object containing various dm Vba options to properly perform the refresh</param>
        public RefreshShapeLinksResult UpdateLinkItemsForOIRemote(ShapeRef[] shapes, RefreshShapeLinksOptions options)
        {
            // The message names RefreshShapeLinks while the call is UpdateLinkItemsForOIRemote;
            // searches for the failing call should use both names.
            try
            {
                return _iGlobal.UpdateLinkItemsForOIRemote(shapes, options);
            }
            catch (Exception ex)
            {
                throw new InvalidOperationException("Failed to invoke DMPresLinkPPT.iGlobal.RefreshShapeLinks", ex);
            }
        }

        /// <summary>
        /// Invokes the internal DMPresLinkPPT.iGlobal.SwitchSmartComponent method.
        /// </summary>
        public ShapeRef[] PerformSwitchSmartComponent(ShapeRef shape, string selectedComponent)
        {
            // Wrapping keeps the original exception as InnerException, so the host's error detail
            // stays available for logging.
            try
            {
                return _iGlobal.SwitchSmartComponent(shape, selectedComponent);
            }
            catch (Exception ex)
            {
                throw new InvalidOperationException("Failed to invoke DMPresLinkPPT.iGlobal.SwitchSmartComponent", ex);
            }
        }

        /// <summary>
        /// Invokes the internal DMPresLinkPPT.iGlobal.GetPresLinkInfoForShape method.
        /// </summary>
        public PresLinkFileContent[] GetPresLinkInfoForShape(ShapeRef shapeRef, string openPresentationId)
        {
            // Any exception from the lookup, including argument errors, reaches callers only as
            // InvalidOperationException.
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
        /// Invokes the internal DMPresLinkPPT.iGlobal.ReadPresLinkFileBytes method.
        /// </summary>
        public byte[] ReadPresLinkFileBytes(string folderPath, string fileName, string fileUID)
        {
            // IOException is let through unwrapped so callers can tell a file read failure apart
            // from a failure of the interface itself.
            try
            {
                return _iGlobal.ReadPresLinkFileBytes(folderPath, fileName, fileUID);
            }
            catch (System.IO.IOException)
            {
                throw; // propagate as-is
            }
            catch (Exception ex)
            {
                throw new InvalidOperationException("Failed to invoke DMPresLinkPPT.iGlobal.ReadPresLinkFileBytes", ex);
            }
        }
    }
}
