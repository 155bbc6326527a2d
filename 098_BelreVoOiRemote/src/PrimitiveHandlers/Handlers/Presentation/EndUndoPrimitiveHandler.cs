/*
 * Exposes presentation.experimental.endUndo. After rejecting a null entry text, it resolves the
 * target presentation from the optional reference and passes both to the undo service's EndUndo.
 */
using System;
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Presentation;
using BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation;
using BelreVo.Utilities.Office.PowerPoint.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Presentation
{
    public partial class EndUndoPrimitiveHandler : IPrimitiveHandler
    {
        private readonly IUndo _undo;

        private readonly IPresentationByRefLocator _locator;

        public string Name => "presentation.experimental.endUndo";

        public EndUndoPrimitiveHandler(IUndo undo, IPresentationByRefLocator locator)
        {
            _undo = undo ?? throw new ArgumentNullException(nameof(undo));
            _locator = locator ?? throw new ArgumentNullException(nameof(locator));
        }

        public void Invoke(string undoEntryText, EndUndoOptions options = null)
        {
            // Only null is rejected; an empty entry text is passed through.
            if (undoEntryText == null)
            {
                throw new ArgumentNullPrimitiveException(nameof(undoEntryText));
            }

            // Lookup happens after validation, so a null text fails before any presentation is
            // resolved.
            var presentation = _locator.FindByRefOrActive(options?.PresentationRef);

            _undo.EndUndo(undoEntryText, presentation);
        }
    }
}
