using System;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Spreadsheet;
using BelreVo.OiRemote.PrimitiveHandlers.Models.Spreadsheet;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    /// <summary>
    /// Primitive for getting worksheets as a Base64 string. This string represents a .xlsx file - the same format returned by the
    /// Export Workbook button in the UI.
    ///
    /// The file is returned in the Base64 encoded format, so this can be safely transferred using any transport layer.
    /// </summary>
    public class GetWorksheetsAsBase64PrimitiveHandler: IPrimitiveHandler
    {
        /// <summary>
        /// Assigned once; the constructor throws if the service is missing, so the field is never
        /// null.
        /// </summary>
        private readonly IGetWorksheetsAsBase64Service _getWorksheetsAsBase64Service;

        /// <summary>
        /// Experimental command; the payload is an xlsx file encoded as Base64 text, so it can
        /// travel inside a plain JSON string.
        /// </summary>
        public string Name => "spreadsheet.experimental.getWorksheetsAsBase64";

        public GetWorksheetsAsBase64PrimitiveHandler(IGetWorksheetsAsBase64Service getWorksheetsAsBase64Service)
        {
            // This is a different dependency from the other handlers, and the null check makes a
            // missing service fail at construction rather than on the first call.
            _getWorksheetsAsBase64Service = getWorksheetsAsBase64Service ?? throw new ArgumentNullException(nameof(getWorksheetsAsBase64Service));
        }

        /// <summary>
        /// Gets a Base 64 string representing an xlsx file, the same format as the result of 
        /// clicking Excel's Export Workbook button. The Base64 encoding means that you can transfer the content
        /// with any transport layer to represent byte data e. g. HTTP Request Content.
        /// </summary>
        /// <returns> <see cref="string"/> </returns>
        /// <param name="options">
        /// Optional <see cref="GetWorksheetsAsBase64Options"/> options, including worksheet names,
        /// output directory, file name, file overwrite policy, and excluding picture shapes.
        /// </param>
        /// <exception cref="BelreVo.OiRemote.PrimitiveHandlers.Exceptions.InvalidPrimitiveOptionsArgumentException"/>
        /// <exception cref="BelreVo.OiRemote.PrimitiveHandlers.Exceptions.ArgumentNullPrimitiveException"/>
        public string Invoke(GetWorksheetsAsBase64Options options = null)
        {
            // Null options are replaced with a default instance, so the service never receives
            // null options. The exceptions listed above can therefore only come from the service,
            // since nothing here throws. The string grows with the workbook, because Base64 output
            // is about four thirds the size of the file.
            return _getWorksheetsAsBase64Service.GetWorksheetsAsBase64(options ?? new GetWorksheetsAsBase64Options());
        }
    }
}
