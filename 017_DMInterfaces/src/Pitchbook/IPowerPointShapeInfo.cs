using System.Collections.Generic;
using System.Linq;

namespace DMInterfaces.Pitchbook
{
    /// <summary>
    /// Represents the model interface for PowerPoint shapes
    /// https://msdn.microsoft.com/en-us/library/office/ff744723.aspx
    /// </summary>
    public interface IPowerPointShapeInfo
    {
        /// <summary>
        /// Unique id of a slide.
        /// </summary>
        int SlideId { get; set; }

        /// <summary>
        /// Unique id of a shape.
        /// </summary>
        int Id { get; }

        /// <summary>
        /// The human-readable name of the shape.
        /// </summary>
        string Name { get; }

        /// <summary>
        /// The vertical distance from the top edge of the slide to
        /// the top edge of the shape(in points). 
        /// </summary>
        float Top { get; }

        /// <summary>
        /// The horizontal distance from the upper-left corner of the 
        /// slide to the upper-left corner of the shape(in points).
        /// </summary>
        float Left { get; }

        /// <summary>
        /// The width of the shape(in points).
        /// </summary>
        float Width { get; }

        /// <summary>
        /// The height of the shape(in points).
        /// </summary>
        float Height { get; }

        /// <summary>
        /// Tags are custom name-value combinations that you can attach to a shape
        /// or range during or after slide design. These customizations are 
        /// generally used for communication between the add-ins or VBA 
        /// applications that provide additional functionality to your presentation. 
        /// The collection of tags preserves attribute states with the shape or range 
        /// so that the data associated with the shape or range. 
        /// https://msdn.microsoft.com/en-us/library/office/ff741479.aspx
        /// </summary>
        IDictionary<string, string> Tags { get; }

        /// <summary>
        /// Width and Height are in points, so with 72 points to the inch a 144-point width gives
        /// 2.0 inches.
        /// </summary>
        double GetShapeWidthInInches();

        /// <summary>
        /// Same conversion as the width: a 36-point height gives 0.5 inches.
        /// </summary>
        double GetShapeHeightInInches();
    }
}
