/*
 * Declares presentation operations together with IPresentationTagger's tag members. Several
 * members take an optional Presentation that defaults to null, while SelectSlides,
 * ValidateSlideExists, GetSlideCount and GetSlideSetup take none; slides are addressed by string
 * ids.
 */
using Microsoft.Office.Interop.PowerPoint;
using System.Collections.Generic;
using BelreVo.Utilities.Office.Finster.Types;
using BelreVo.Utilities.Office.Finster.Exceptions;
using BelreVo.Utilities.Office.OiRemote.PowerPoint.Models;

namespace BelreVo.Utilities.Office.OiRemote.Interfaces
{
    public interface IPowerPointPresentationOperations: IPresentationTagger
    {
        Presentation GetActivePresentation();
        int GetSlideCount();
        SlideSetup GetSlideSetup();
        IList<OIRemotePresentation> GetOpenPresentations();
        /// <summary>
        /// The batch arrives as a JSON string; chartCreateMethod is nullable, so leaving it out
        /// passes null rather than an enum member.
        /// </summary>
        PerformBatchPPTOperationsResult PerformBatchOperations(string json, Presentation presentation = null, ChartCreateMethod? chartCreateMethod = null);
        void DeleteSlide(string slideId, Presentation presentation = null);
        void SelectSlides(string[] slideIds);
        void ValidateSlideExists(string slideId);
        /// <summary>
        /// All four optional arguments default to null, and the result is a string.
        /// </summary>
        string AddNewSlide(Presentation presentation = null, string targetSlideId = null, string layoutName = null, string slideMasterName = null);
        void SetSlideLayout(string slideId, string layoutName, string slideMasterName = null, Presentation presentation = null);
    }
}
