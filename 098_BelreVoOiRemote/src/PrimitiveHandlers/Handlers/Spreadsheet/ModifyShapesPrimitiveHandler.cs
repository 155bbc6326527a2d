using System;
using System.Linq;
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.PrimitiveHandlers.Models;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    /// <summary>
    /// Primitive handler for modifying shapes
    /// </summary>
    /// <seealso cref="IPrimitiveHandler" />
    public class ModifyShapesPrimitiveHandler : IPrimitiveHandler
    {
        /// <summary>
        /// Set once in the constructor and never null afterwards.
        /// </summary>
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        /// <inheritdoc />
        public string Name { get; } = "spreadsheet.modifyShapes";

        /// <summary>
        /// Initializes a new instance of the <see cref="ModifyShapesPrimitiveHandler"/> class.
        /// </summary>
        /// <param name="spreadsheetHandler">An instance of <see cref="ISpreadsheetHandler"/>.</param>
        /// <exception cref="ArgumentNullException">Thrown if <paramref name="spreadsheetHandler"/> is <see langword="null"/>.</exception>
        public ModifyShapesPrimitiveHandler(
            ISpreadsheetHandler spreadsheetHandler)
        {
            // Fails fast on a null handler, so Invoke can rely on the field.
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// Modifies shapes based on the passed shape modification details and returns a result with the
        /// success state of the full operation, individual instances of success, and any errors that occurred.
        /// </summary>
        /// <param name="shapeModifications">Details about the modifications that need to occur.</param>
        /// <returns>
        /// A <see cref="PrimitivesResult{TPartialResult,TRequest}"/> where the 
        /// <see cref="PrimitivesResult{TPartialResult,TRequest}.PartialResult"/> is always <see langword="null"/>.
        /// </returns>
        public PrimitivesResult<object, ModifyShape> Invoke(ModifyShape[] shapeModifications)
        {
            // The returned list is dereferenced straight away, so the spreadsheet handler must
            // return an empty list rather than null.
            var errorList = _spreadsheetHandler.ModifyShapes(shapeModifications);
            // An empty error list means every modification succeeded, so the result carries only a
            // null partial result.
            if (errorList.Count == 0)
            {
                return new PrimitivesResult<object, ModifyShape>((object)null);
            }

            // Each error is copied into a PrimitivesResultError, keeping its code, message and
            // context. For example, 2 errors give a result holding 2 error entries.
            return new PrimitivesResult<object, ModifyShape>(
                errorList.Select(
                    e =>
                        new PrimitivesResultError<ModifyShape>(
                            e.Code,
                            e.Message,
                            e.Context)).ToList());
        }
    }
}
