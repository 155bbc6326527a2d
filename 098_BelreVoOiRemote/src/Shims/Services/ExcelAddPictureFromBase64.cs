/*
 * Adds a base64-encoded image to a worksheet of the active Excel workbook. AddPicture validates
 * the input, resolves the target sheet and takes the picture position from the top-left corner of
 * the anchor cell. It decodes the image into a temporary file, inserts it from there, then names
 * and optionally selects the new shape. The temporary file is removed in a finally block whether
 * insertion succeeds or fails. The result pairs the shape with its worksheet name.
 */
using System;
using System.IO.Abstractions;
using BelreVo.OiRemote.Shims.Interfaces;
using BelreVo.Utilities.Office.Excel.Exceptions;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using BelreVo.Utilities.Office.PowerPoint.Exceptions;
using BelreVo.Utilities.Office.PowerPoint.Interfaces;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.Excel;
using Presentation = Microsoft.Office.Interop.PowerPoint.Presentation;
using Slide = Microsoft.Office.Interop.PowerPoint.Slide;
using Shape = Microsoft.Office.Interop.Excel.Shape;
using Worksheet = Microsoft.Office.Interop.Excel.Worksheet;
using BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet;

namespace BelreVo.OiRemote.Shims.Services;

/// <summary>
/// Default implementation of IExcelAddPictureFromBase64 using Excel COM interop.
/// </summary>
public partial class ExcelAddPictureFromBase64 : IExcelAddPictureFromBase64
{
    private readonly IExcelApplicationWrapper _excelAppWrapper;

    private readonly IFileSystem _fileSystem;

    public ExcelAddPictureFromBase64(
        IExcelApplicationWrapper excelAppWrapper,
        IFileSystem fileSystem)
    {
        _excelAppWrapper = excelAppWrapper ?? throw new ArgumentNullException(nameof(excelAppWrapper));
        _fileSystem = fileSystem ?? throw new ArgumentNullException(nameof(fileSystem));
    }

    /// <inheritdoc />
    public WorkbookPicture AddPicture(string imageBase64, AddImageOptions options)
    {
        if (imageBase64 == null)
        {
            throw new ArgumentNullException(nameof(imageBase64));
        }

        // Only the exact empty string is rejected here; whitespace or other malformed base64 fails
        // later in Convert.FromBase64String with a FormatException.
        if (imageBase64 == "")
        {
            throw new ArgumentException("The base64 image cannot be empty.", nameof(imageBase64));
        }

        if (options == null)
        {
            throw new ArgumentNullException(nameof(options));
        }

        Workbook? workbook = _excelAppWrapper.ActiveWorkbook;
        if (workbook == null)
        {
            throw new ExcelNoActiveWorkbookException("No active workbook found.");
        }

        Worksheet worksheet = ResolveWorksheet(workbook, options.SheetName);

        Range anchorCell = worksheet.Range[options.AnchorCell];
        // Range.Left and Top come back as object holding a double, so they are unboxed to double
        // before narrowing to float points.
        float left = (float)(double)anchorCell.Left;
        float top = (float)(double)anchorCell.Top;
        
        // Decoding happens before the temp file is requested, so bad base64 throws without leaving
        // a file behind.
        byte[] imageBytes = Convert.FromBase64String(imageBase64);
        string tempFilePath = _fileSystem.Path.GetTempFileName();
        try
        {
            _fileSystem.File.WriteAllBytes(tempFilePath, imageBytes);

            // msoFalse for LinkToFile and msoTrue for SaveWithDocument embed the image in the
            // workbook, which is why the temporary file can be deleted afterwards.
            Shape picture = worksheet.Shapes.AddPicture(
                tempFilePath,
                MsoTriState.msoFalse,
                MsoTriState.msoTrue,
                left,
                top,
                options.Width,
                options.Height
            );
            
            if (picture == null)
            {
                throw new InvalidOperationException("Failed to add picture to Excel worksheet.");
            }

            picture.Name = options.Name;
            if (options.ShouldSelectImage)
            {
                picture.Select(true);
            }

            return new WorkbookPicture(picture, worksheet.Name);
        }
        finally
        {
            // Delete errors are swallowed so they can't replace the exception that caused the
            // unwind or discard a successful result.
            if (_fileSystem.File.Exists(tempFilePath))
            {
                try
                {
                    _fileSystem.File.Delete(tempFilePath);
                }
                catch
                {
                }
            }
        }
    }
    
    /// <summary>
    /// With no sheet name the active sheet is used; a chart sheet or other non-worksheet is
    /// rejected in both cases. A lookup that throws, such as one for an unknown name, becomes
    /// ExcelSheetNotFoundException with the original as the inner exception.
    /// </summary>
    private static Worksheet ResolveWorksheet(Workbook workbook, string? sheetName)
    {
        if (string.IsNullOrEmpty(sheetName))
        {
            dynamic? activeSheetResult = workbook.ActiveSheet;
            if (!(activeSheetResult is Worksheet worksheet))
            {
                throw new ExcelSheetInvalidException(
                    "The active sheet is not a worksheet. Pictures can only be added to worksheets.");
            }

            return worksheet;
        }

        dynamic? sheetResult;
        try
        {
            sheetResult = workbook.Sheets[sheetName];
        }
        catch (Exception ex)
        {
            throw new ExcelSheetNotFoundException(
                $"Worksheet '{sheetName}' was not found in the active workbook.", ex);
        }

        if (!(sheetResult is Worksheet result))
        {
            throw new ExcelSheetInvalidException(
                $"Sheet '{sheetName}' is not a worksheet. Pictures can only be added to worksheets.");
        }

        return result;
    }
}
