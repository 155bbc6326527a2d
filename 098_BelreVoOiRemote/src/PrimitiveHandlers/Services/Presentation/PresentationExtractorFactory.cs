/*
 * Creates presentation extractors for a PowerPoint interop presentation, building a new
 * OfficeInteropPresentationExtractor on every call with no caching or shared state.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Presentation;
using Microsoft.Office.Interop.PowerPoint;
using PowerPointPresentation = Microsoft.Office.Interop.PowerPoint.Presentation;

namespace BelreVo.OiRemote.PrimitiveHandlers.Services.Presentation
{
	/// <summary>
	/// Factory for creating OfficeInteropPresentationExtractor instances.
	/// </summary>
	internal class PresentationExtractorFactory : IPresentationExtractorFactory
	{
		/// <inheritdoc />
		public IPresentationExtractor CreateExtractor(PowerPointPresentation presentation)
		{
			// The presentation is passed straight through without a null check here, so any
			// validation happens in the extractor.
			return new OfficeInteropPresentationExtractor(presentation);
		}
	}
}
