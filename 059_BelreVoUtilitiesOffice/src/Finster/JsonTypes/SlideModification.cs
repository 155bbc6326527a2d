using System.Collections.Generic;

namespace BelreVo.Utilities.Office.Finster.JsonTypes
{
    /// <summary>
    /// A slide, named by the batch's own id or the slide id, or else by its index, and the shapes to change on it.
    /// </summary>
    internal class SlideModification
    {
        public SlideModification()
        {
        }

        public SlideModification(SlideModification other)
        {
            Action = other.Action;
            Id = other.Id;
            Index = other.Index;
            DuplicatedSlideId = other.DuplicatedSlideId;
            Shapes = other.Shapes;
        }

        public ActionType? Action { get; set; }

        public string Id { get; set; }

        /// <summary>
        /// Zero-based position of the slide, used when no id is given.
        /// </summary>
        public int Index { get; set; }

        /// <summary>
        /// The id under which a duplicate of this slide is known to later operations.
        /// </summary>
        public string DuplicatedSlideId { get; set; }

        public List<ShapeModification> Shapes { get; set; }

        public string GetNameOrIndex()
        {
            return string.IsNullOrEmpty(Id) ? Index.ToString() : Id;
        }
    }
}
