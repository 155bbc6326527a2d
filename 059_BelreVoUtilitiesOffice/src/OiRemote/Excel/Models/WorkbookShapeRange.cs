using Microsoft.Office.Core;
using Microsoft.Office.Interop.Excel;
using Newtonsoft.Json;
using System.Collections.Generic;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Model class representing a workbook shape range
    /// </summary>
    public class WorkbookShapeRange : IWorkbookObject
    {
        /// <summary>
        /// Workbook object type
        /// </summary>
        [JsonProperty("type")]
        public string Type => "ShapeRange";

        /// <summary>
        /// Gets or sets the shapes in this range
        /// </summary>
        [JsonProperty("shapes")]
        public List<IWorkbookObject> Shapes { get; set; }

        /// <summary>
        /// Initializes a new instance of the WorkbookShapeRange class
        /// </summary>
        public WorkbookShapeRange()
        {
        }

        /// <summary>
        /// Initializes a new instance of the WorkbookShapeRange class from an Excel ShapeRange object
        /// </summary>
        /// <param name="shapeRange">The Excel ShapeRange object to convert</param>
        public WorkbookShapeRange(Microsoft.Office.Interop.Excel.ShapeRange shapeRange)
        {
            // Shapes is always non-null after this constructor, and it is empty for an empty shape
            // range.
            Shapes = new List<IWorkbookObject>();

            // Each shape produces exactly one entry, checked in this order: chart, then OLE
            // object, then generic shape.
            foreach (Shape shape in shapeRange)
            {
                if (shape.HasChart == MsoTriState.msoTrue)
                {
                    Shapes.Add(new ChartInfo(shape.Chart));
                }
                else
                {
                    // Try to get OLE object information
                    try
                    {
                        // An OLE entry is added only when OLEFormat is non-null and the conversion
                        // does not throw. The continue skips the generic fallback for that shape.
                        if (shape.OLEFormat != null)
                        {
                            Shapes.Add(new WorkbookOleObject(shape.OLEFormat.Object as OLEObject));
                            continue;
                        }
                    }
                    catch (System.Exception exception)
                    {
                        // If the OLE read throws, the shape is logged and then added as a generic
                        // WorkbookShape, so it is never dropped.
                        OfficeLogger.Error("Failed to get OLE object info for shape", exception);
                    }

                    // If we got here, either not an OLE object or there was an error getting OLE details
                    // Fall back to generic shape information
                    Shapes.Add(new WorkbookShape(shape));
                }
            }
        }
    }
}
