using System;
using System.Linq;

namespace DMInterfaces.Pitchbook.Models.PrimitivesApi
{
    /// <summary>
    /// Basic information definition of a PowerPoint shape.
    /// </summary>
    public class ShapeRef
    {
        /// <summary>
        /// Unique ID of the shape. Use the Name property to retrieve shape information, typically 'name' is more human readable.
        /// 
        /// To access from Pitchbook
        /// Application
        /// .ActivePresentation
        /// .Slides
        /// .Item(slideId)
        /// .Shapes
        /// .Item(uniqueId)
        /// </summary>
        public string Id { get; }

        /// <summary>
        /// Name of the PowerPoint shape.
        /// </summary>
        public string Name { get; }

        /// <summary>
        /// Unique Id of the PowerPoint slide. If the slide has never been saved, it will return empty string.
        /// </summary>
        public string SlideId { get; }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="id"></param>
        /// <param name="name"></param>
        /// <param name="slideId"></param>
        public ShapeRef(string id, string name, string slideId)
        {
            // Since id is guaranteed by the PowerPoint API, required for functionality.
            if (string.IsNullOrWhiteSpace(id))
            {
                // Whitespace-only IDs are rejected as well as null, though the exception type is
                // ArgumentNullException in both cases.
                throw new ArgumentNullException(nameof(id));
            }

            // Given ID is unique across all application, slides and other PowerPoint entities.
            // we have to have it in order uniquely identify the PowerPoint shape.
            if (string.IsNullOrWhiteSpace(slideId))
            {
                // SlideId is required too, so a shape reference can never be built for a slide
                // whose ID is empty.
                throw new ArgumentNullException(nameof(slideId));
            }

            Id = id;
            // Name is optional and may be null or empty; only Id and SlideId are enforced.
            Name = name;
            SlideId = slideId;
        }
    }
}
