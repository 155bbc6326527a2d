/*
 * Exposes the presentation.experimental.beginUndo primitive, which takes no arguments and forwards
 * straight to the injected undo service's BeginUndo, resolving no target presentation.
 */
using System;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.PowerPoint.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Presentation
{
    public partial class BeginUndoPrimitiveHandler : IPrimitiveHandler
    {
        private readonly IUndo _undo;

        public string Name => "presentation.experimental.beginUndo";

        public BeginUndoPrimitiveHandler(IUndo undo)
        {
            _undo = undo ?? throw new ArgumentNullException(nameof(undo));
        }

        public void Invoke()
        {
            _undo.BeginUndo();
        }
    }
}
