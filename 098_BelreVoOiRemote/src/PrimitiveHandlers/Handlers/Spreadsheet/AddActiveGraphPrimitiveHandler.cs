using System;

using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.Shims.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    /// <summary>
    /// A <see cref="IPrimitiveHandler"/> for spreadsheet.addActiveGraph
    /// </summary>
    public class AddActiveGraphPrimitiveHandler : IPrimitiveHandler
    {
        private readonly IExcelActiveGraphShim _insertExcelActiveGraphShim;

        /// <inheritdoc />
        public string Name => "spreadsheet.addActiveGraph";

        /// <inheritdoc cref="AddActiveGraphPrimitiveHandler"/>
        /// <exception cref="ArgumentNullException"><paramref name="insertExcelActiveGraphShim"/> is null</exception>
        public AddActiveGraphPrimitiveHandler(IExcelActiveGraphShim insertExcelActiveGraphShim)
        {
            _insertExcelActiveGraphShim = insertExcelActiveGraphShim ?? throw new ArgumentNullException(nameof(insertExcelActiveGraphShim));
        }

        /// <summary>
        /// Add an Active Graph to the active spreadsheet.
        /// </summary>
        /// <param name="activeGraphContent">A JSON representation of the Active Graph</param>
        public void Invoke(string activeGraphContent)
        {
            // Only null is rejected; an empty or invalid JSON string is left for the shim to
            // refuse.
            if (activeGraphContent == null)
                throw new ArgumentNullPrimitiveException(nameof(activeGraphContent));

            // The shim reports failure as false rather than by throwing, so it is turned into an
            // exception here to give the caller an error instead of a silent no-op.
            if (!_insertExcelActiveGraphShim.AddActiveGraph(activeGraphContent))
                throw new InvalidOperationException("Failed to insert Active Graph.");
        }
    }
}
