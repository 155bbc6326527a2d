/*
 * Exposes presentation.setSelectedShapes. It validates the slide ID and the shape ID array, then
 * asks the shape operations service to select those shapes on that slide.
 */
using System.Linq;
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Presentation
{
    public partial class SetSelectedShapesHandler : IPrimitiveHandler
    {
        private readonly IPowerPointShapeOperations _shapeOperations;

        public string Name => "presentation.setSelectedShapes";

        public SetSelectedShapesHandler(IPowerPointShapeOperations shapeOperations)
        {
            _shapeOperations = shapeOperations ?? throw new System.ArgumentNullException(nameof(shapeOperations));
        }

        public void Invoke(string slideId, string[] shapeIds)
        {
            // Whitespace-only slide IDs are rejected, as well as null and empty ones.
            if (string.IsNullOrWhiteSpace(slideId))
            {
                throw new InvalidArgumentPrimitiveException($"{nameof(slideId)} cannot be null or empty.");
            }

            // An empty array passes this check and is forwarded to the service. Individual IDs in
            // the array are not checked.
            if (shapeIds == null)
            {
                throw new InvalidArgumentPrimitiveException($"{nameof(shapeIds)} cannot be null.");
            }
            
            _shapeOperations.SelectShapes(slideId, shapeIds.AsEnumerable());
        }
    }
}
