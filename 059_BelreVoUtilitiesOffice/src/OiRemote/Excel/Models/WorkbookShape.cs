using Microsoft.Office.Core;
using Microsoft.Office.Interop.Excel;
using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Model class representing a workbook shape.
    /// </summary>
    public class WorkbookShape : IWorkbookObject
    {
        /// <summary>
        /// Workbook object type
        /// </summary>
        [JsonProperty("type")]
        public string Type => "Shape";

        /// <summary>
        /// Gets or sets the name of the object
        /// </summary>
        [JsonProperty("name")]
        public string Name { get; set; }

        /// <summary>
        /// Gets or sets the shape type
        /// </summary>
        [JsonProperty("shapeType")]
        public MsoShapeType ShapeType { get; set; }

        /// <summary>
        /// Gets or sets the auto shape type
        /// </summary>
        [JsonProperty("autoShapeType")]
        public MsoAutoShapeType AutoShapeType { get; set; }

        /// <summary>
        /// Gets or sets the shape position
        /// </summary>
        [JsonProperty("position")]
        public ShapePosition Position { get; set; }

        /// <summary>
        /// Gets or sets the shape text
        /// </summary>
        [JsonProperty("text")]
        public string Text { get; set; }

        /// <summary>
        /// Gets or sets the shape ID
        /// </summary>
        [JsonProperty("id")]
        public int Id { get; set; }

        /// <summary>
        /// Initializes a new instance of the WorkbookShape class
        /// </summary>
        public WorkbookShape()
        {
        }

        /// <summary>
        /// Initializes a new instance of the WorkbookShape class from an Excel Shape object
        /// </summary>
        /// <param name="shape">The Excel Shape object to convert</param>
        public WorkbookShape(Shape shape)
        {
            // These reads are not guarded, so a failure on any of them aborts construction. Only
            // the text read below is protected.
            Name = shape.Name;
            ShapeType = shape.Type;
            AutoShapeType = shape.AutoShapeType;
            // Position values are copied as Excel reports them for Top, Left, Width and Height.
            Position = new ShapePosition
            {
                Top = shape.Top,
                Left = shape.Left,
                Width = shape.Width,
                Height = shape.Height
            };
            Id = shape.ID;

            // Text is read last inside a try block, because shapes without a text frame throw
            // here. Text then stays null while every other property is already set.
            try
            {
                Text = shape.TextFrame2.TextRange.Text;
            }
            catch (System.Exception exception)
            {
                // Name is already set at this point, so the log message can identify the shape.
                OfficeLogger.Error($"Failed to get text for shape '{Name}'", exception);
            }
        }
    }
}
