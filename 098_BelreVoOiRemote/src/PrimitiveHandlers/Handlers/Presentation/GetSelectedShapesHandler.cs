/*
 * Exposes presentation.getSelectedShapes by mapping each selected shape from the slides shim into
 * a PowerPointShapeModel, returning the models as an array typed as object.
 */
using System.Linq;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.PrimitiveHandlers.Models;
using BelreVo.OiRemote.Shims.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Presentation
{
    public class GetSelectedShapesHandler : IPrimitiveHandler
    {
        private readonly IDMInsertPowerPointSlidesShim _dmShim;

        public string Name => "presentation.getSelectedShapes";

        public GetSelectedShapesHandler(IDMInsertPowerPointSlidesShim dmCoiCom)
        {
            _dmShim = dmCoiCom ?? throw new System.ArgumentNullException(nameof(dmCoiCom));
        }

        public object Invoke()
        {
            // Slide and shape IDs are converted to strings. ToArray forces the projection to run
            // before the handler returns, rather than when the caller enumerates.
            return _dmShim.GetSelectedShapes()
                .Select(x => new PowerPointShapeModel
                {
                    SlideId = x.SlideId.ToString(),
                    Id = x.Id.ToString(),
                    Name = x.Name,
                    Top = x.Top,
                    Left = x.Left,
                    Width = x.Width,
                    Height = x.Height,
                    Tags = x.Tags,
                })
                .ToArray();
        }
    }
}
