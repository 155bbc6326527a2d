/*
 * Exposes presentation.experimental.setUndoText. It rejects a null entry text, resolves the target
 * presentation from the optional reference, and hands both to the undo service's SetUndoText.
 */
using System;
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Presentation;
using BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation;
using BelreVo.Utilities.Office.PowerPoint.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Presentation
{
    public partial class SetUndoTextPrimitiveHandler : IPrimitiveHandler
    {
        private readonly IUndo _undo;

        private readonly IPresentationByRefLocator _locator;

        public string Name => "presentation.experimental.setUndoText";

        public SetUndoTextPrimitiveHandler(IUndo undo, IPresentationByRefLocator locator)
        {
            _undo = undo ?? throw new ArgumentNullException(nameof(undo));
            _locator = locator ?? throw new ArgumentNullException(nameof(locator));
        }

        public void Invoke(string undoEntryText, SetUndoTextOptions options = null)
        {
            // Empty text is allowed; only null fails, with an ArgumentNullPrimitiveException.
            if (undoEntryText == null)
            {
                throw new ArgumentNullPrimitiveException(nameof(undoEntryText));
            }

            // A null options object passes a null reference to the locator.
            var presentation = _locator.FindByRefOrActive(options?.PresentationRef);

            _undo.SetUndoText(undoEntryText, presentation);
        }
    }
}
