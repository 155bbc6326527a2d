/*
 * Looks up one Slide by id string, or several at once. The batch call returns a
 * SlideRangeLookupResult rather than a bare SlideRange.
 */
using BelreVo.Utilities.Office.PowerPoint.Models;
using Microsoft.Office.Interop.PowerPoint;
using System.Collections.Generic;

namespace BelreVo.Utilities.Office.PowerPoint.Interfaces
{
    public interface IPowerPointSlideSelector
    {
        Slide FindSlideById(Presentation presentation, string slideIdStr);

        SlideRangeLookupResult FindSlideRangeByIds(Presentation presentation, IEnumerable<string> slideIds);
    }
}
