using System.Collections.Generic;

namespace BelreVo.Utilities.Office.Finster.JsonTypes
{
    /// <summary>
    /// The root of a batch of operations: the slides to create, modify, duplicate or delete, in order.
    /// </summary>
    internal class PresentationModification
    {
        public List<SlideModification> Slides { get; set; } = new List<SlideModification>();
    }
}
