/*
 * Creates a basic geometric shape on a slide, looks one up, or deletes one, depending on the
 * action. Lines and straight connectors are drawn from a start point (left, top) to an end point
 * (left + width, top + height). Every other geometric type is converted to a PowerPoint auto-shape
 * type and placed in a bounding box of the given width and height. All four coordinates are
 * mandatory on create. Modify and duplicate only resolve the existing shape and change nothing in
 * it.
 */
using System;
using System.Text;
using BelreVo.Utilities.Office.Finster.JsonTypes;
using BelreVo.Utilities.Office.Finster.Utilities;
using BelreVo.Utilities.Office.Finster.Interfaces;
using BelreVo.Utilities.Office.Finster.Types;
using Microsoft.Office.Core;

namespace BelreVo.Utilities.Office.Finster.Operations
{
    class GeometricType : IFinsterShapeOperation
    {
        public string OperationName
        {
            get { return this.GetType().Name; }
        }

        public OperationStatus Perform(PowerPointUtilities powerPointUtils, SlideModification slideModification, string shapeId,
                                       IFinsterOperationContainer container, ActionType action, ParseContext context)
        {
            var shapeModification = container as ShapeModification;
            if (shapeModification == null)
                throw new ArgumentException("Unexpected container type " + container.GetType().Name);

            var slide = powerPointUtils.GetSlide(slideModification);
            Microsoft.Office.Interop.PowerPoint.Shape shape = null;

            switch (action)
            {
                case ActionType.create:
                    // When the operation is dispatched by OperationsMap, GeometricType is
                    // non-null, because operations only run for container properties that have a
                    // value. Under that condition, .Value does not throw.
                    switch (shapeModification.GeometricType.Value)
                    {
                        case GeometricShapeType.line:
                            // The width and height are added to the start point to get the far
                            // end. For example, left 10, top 20, width 100 and height 0 give a
                            // horizontal line from (10, 20) to (110, 20). Arguments are evaluated
                            // left to right, so a missing left is reported before top.
                            shape = slide.Shapes.AddLine(JsonUtilities.Mandatory<float>(shapeModification.Left, "left"),
                                                         JsonUtilities.Mandatory<float>(shapeModification.Top, "top"),
                                                         (float) (shapeModification.Left + JsonUtilities.Mandatory<float>(shapeModification.Width, "width")),
                                                         (float) (shapeModification.Top + JsonUtilities.Mandatory<float>(shapeModification.Height, "height")));
                            break;

                        // Uses the same endpoint arithmetic as the line case, but creates a
                        // straight connector in place of a plain line.
                        case GeometricShapeType.straightConnector:
                            shape = slide.Shapes.AddConnector(MsoConnectorType.msoConnectorStraight,
                                                              JsonUtilities.Mandatory<float>(shapeModification.Left, "left"),
                                                              JsonUtilities.Mandatory<float>(shapeModification.Top, "top"),
                                                              (float) (shapeModification.Left + JsonUtilities.Mandatory<float>(shapeModification.Width, "width")),
                                                              (float) (shapeModification.Top + JsonUtilities.Mandatory<float>(shapeModification.Height, "height")));
                            break;

                        default:
                            // Unlike the two cases above, AddShape takes the width and height
                            // directly as the box size, not as an end point.
                            shape = slide.Shapes.AddShape(Converters.ConvertGeometricShape.Convert(shapeModification.GeometricType.Value),
                                                          JsonUtilities.Mandatory<float>(shapeModification.Left, "left"),
                                                          JsonUtilities.Mandatory<float>(shapeModification.Top, "top"),
                                                          JsonUtilities.Mandatory<float>(shapeModification.Width, "width"),
                                                          JsonUtilities.Mandatory<float>(shapeModification.Height, "height"));
                            break;
                    }
                    // Registers the new shape under shapeModification.Id, so later operations can
                    // look it up by that id.
                    powerPointUtils.AddShape(shapeModification.Id, shape);
                    break;

                case ActionType.modify:
                // Only resolves the shape. Any other operations that OperationsMap runs for the
                // same container make the actual edits.
                case ActionType.duplicate: // just foolproofing
                    shape = powerPointUtils.GetShape(slideModification, shapeId);
                    break;

                case ActionType.delete:
                    shape = powerPointUtils.GetShape(slideModification, shapeId);
                    // Removes the shape from the slide and returns at once, so nothing after the
                    // switch runs for a delete.
                    shape.Delete();
                    return OperationStatus.Success;
            }

            return OperationStatus.Success;
        }
    }
}
