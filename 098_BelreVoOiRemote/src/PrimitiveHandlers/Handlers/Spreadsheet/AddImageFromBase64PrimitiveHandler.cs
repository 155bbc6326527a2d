using System;

using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.Shims.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    /// <summary>
    /// The primitive handler for the add image primitive.
    /// </summary>
    public class AddImageFromBase64PrimitiveHandler : IPrimitiveHandler
    {
        /// <summary>
        /// Marker that ends the header of a data URI, as in "data:image/png;base64,"; everything
        /// after it is the encoded image.
        /// </summary>
        private const string DataUriPrefix = "base64,";
        private readonly IExcelAddPictureFromBase64 _addPicture;

        /// <summary>
        /// The name of this primitive.
        /// </summary>
        public string Name => "spreadsheet.experimental.addImageFromBase64";

        /// <inheritdoc cref="AddImageFromBase64PrimitiveHandler"/>
        /// <exception cref="ArgumentNullException"><paramref name="addPicture"/> is null</exception>
        public AddImageFromBase64PrimitiveHandler(
            IExcelAddPictureFromBase64 addPicture)
        {
            _addPicture = addPicture ?? throw new ArgumentNullException(nameof(addPicture));
        }

        /// <summary>
        /// Invokes the primitive handler. Adds the image to the spreadsheet at the specified dimensions and anchor cell.
        /// </summary>
        /// <param name="dataUri">
        /// The image file that is being added to the spreadsheet.
        /// Can be gotten by fetching the file (can be base64 encoded).
        /// FileSource.GetFile("file.png").Content
        /// </param>
        /// <param name="addImageOptions">
        /// Options used inserting the image into the spreadsheet.
        /// </param>
        /// <returns>
        /// Returns an ExcelPicture model containing information about the picture inserted into the spreadsheet.
        /// </returns>
        /// <exception cref="InvalidArgumentPrimitiveException">
        /// The dataUri, options, anchorCell or name parameters are null or empty.
        /// </exception>
        public WorkbookPicture Invoke(string dataUri, AddImageOptions addImageOptions)
        {
            // Checks run before any call into the spreadsheet, so invalid input never reaches the
            // picture inserter.
            if (string.IsNullOrEmpty(dataUri))
            {
                throw new InvalidArgumentPrimitiveException($"{nameof(dataUri)} cannot be null or empty.");
            }

            if (addImageOptions == null)
            {
                throw new InvalidArgumentPrimitiveException($"{nameof(addImageOptions)} is required.");
            }

            // AnchorCell and Name are only checked for null or empty; whitespace or an invalid A1
            // address is passed through.
            if (string.IsNullOrEmpty(addImageOptions.AnchorCell))
            {
                throw new InvalidArgumentPrimitiveException($"{nameof(addImageOptions.AnchorCell)} is required.");
            }

            if (string.IsNullOrEmpty(addImageOptions.Name))
            {
                throw new InvalidArgumentPrimitiveException($"{nameof(addImageOptions.Name)} is required.");
            }

            return _addPicture.AddPicture(ExtractBase64(dataUri), addImageOptions);
        }

        private static string ExtractBase64(string dataUri)
        {
            // The match ignores case and takes the first occurrence, so "BASE64," also counts as
            // the marker. For "data:image/png;base64,iVBOR" the index is 15, and the text from
            // index 22 on, "iVBOR", is kept.
            var index = dataUri.IndexOf(DataUriPrefix, StringComparison.OrdinalIgnoreCase);

            // Input without the marker is treated as raw Base64 and returned unchanged, so plain
            // Base64 and data URIs are both accepted.
            return index >= 0
                ? dataUri.Substring(index + DataUriPrefix.Length)
                : dataUri;
        }
    }

    /// <summary>
    /// Options that can be specified when adding a picture to a spreadsheet.
    /// </summary>
    public class AddImageOptions
    {
        /// <summary>
        /// The anchor cell the added picture will be added to in A1 notation.(e.g "A1", "C10", "S100")
        /// </summary>
        public string AnchorCell { get; set; }

        /// <summary>
        /// The name of the sheet the picture should be added to.
        /// If this is null or whitespace, the picture will be added to the active spreadsheet.
        /// </summary>
        public string SheetName { get; set; }

        /// <summary>
        /// The desired width of the image in points
        /// </summary>
        public float Width { get; set; } = 60f;

        /// <summary>
        /// The desired height of the image in points
        /// </summary>
        public float Height { get; set; } = 60f;

        /// <summary>
        /// What the image will be named in the spreadsheet.
        /// </summary>
        public string Name { get; set; }

        /// <summary>
        /// Off by default, so adding an image leaves the current selection unchanged unless the
        /// caller asks otherwise.
        /// </summary>
        public bool ShouldSelectImage { get; set; } = false;
    }
}
