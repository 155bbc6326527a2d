/*
 * Exposes the presentation.addActiveGraph primitive. Invoke rejects null content, passes the
 * content string to the injected PowerPoint shim, and turns a false result from the shim into an
 * InvalidOperationException.
 */
using System;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.Shims.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Presentation
{
    public class AddActiveGraphPrimitiveHandler : IPrimitiveHandler
    {
        private readonly IPowerPointActiveGraphShim _addPowerPointActiveGraphShim;

        public string Name => "presentation.addActiveGraph";

        public AddActiveGraphPrimitiveHandler(IPowerPointActiveGraphShim addPowerPointActiveGraphShim)
        {
            _addPowerPointActiveGraphShim = addPowerPointActiveGraphShim ?? throw new System.ArgumentNullException(nameof(addPowerPointActiveGraphShim));
        }

        public void Invoke(string activeGraphContent)
        {
            // Only null is rejected here; an empty string still reaches the shim.
            if(activeGraphContent == null)
            {
                throw new ArgumentNullPrimitiveException(nameof(activeGraphContent));
            }

            bool result = _addPowerPointActiveGraphShim.AddActiveGraph(activeGraphContent);

            // A false result from the shim becomes an exception, so a failed insert never returns
            // normally to the caller.
            if (!result)
            {
                throw new InvalidOperationException("Failed to insert Active Graph.");
            }
        }
    }
}
