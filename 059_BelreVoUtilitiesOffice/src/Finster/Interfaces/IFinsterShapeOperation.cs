using BelreVo.Utilities.Office.Finster.JsonTypes;
using BelreVo.Utilities.Office.Finster.Types;
using BelreVo.Utilities.Office.Finster.Utilities;

namespace BelreVo.Utilities.Office.Finster.Interfaces
{
    /// <summary>
    /// Interface for atomic operations that perform updates within Finster
    /// </summary>
    internal interface IFinsterShapeOperation
    {
        /// <summary>
        /// Perform the finster operation
        /// </summary>
        /// <param name="powerPointUtils">PowerPoint utilities for shape management</param>
        /// <param name="slideModification">The parsed slide JSON</param>
        /// <param name="shapeId">The shape identifier</param>
        /// <param name="container">The container of operations. This can be used to pass along reusable objects.</param>
        /// <param name="action">The shape action (modify)</param>
        /// <param name="context">Context of the transformation</param>
        OperationStatus Perform(PowerPointUtilities powerPointUtils, SlideModification slideModification,
                                string shapeId, IFinsterOperationContainer container, ActionType action, ParseContext context);

        /// <summary>
        /// Name of Finster operation
        /// </summary>
        string OperationName { get; }
    }
}
