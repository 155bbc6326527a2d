/*
 * Accepts only a TableData container, throwing ArgumentException for any other type, then looks up
 * the table's shape by shapeId through powerPointUtils and reports success without changing the
 * shape.
 */
using Microsoft.Office.Interop.PowerPoint;

using System;

using BelreVo.Utilities.Office.Finster.Interfaces;
using BelreVo.Utilities.Office.Finster.JsonTypes;
using BelreVo.Utilities.Office.Finster.Types;
using BelreVo.Utilities.Office.Finster.Utilities;

namespace BelreVo.Utilities.Office.Finster.Operations.TableOperations
{
    class LayoutSpec : IFinsterShapeOperation
    {
        public string OperationName { get { return GetType().Name; } }

        public OperationStatus Perform(PowerPointUtilities powerPointUtils, SlideModification slideModification, string shapeId, IFinsterOperationContainer container, ActionType action, ParseContext context)
        {
            if (!(container is TableData))
            {
                throw new ArgumentException("Unexpected container type " + container.GetType().Name);
            }

            Shape shape = powerPointUtils.GetShape(slideModification, shapeId);

            return OperationStatus.Success;
        }
    }
}
