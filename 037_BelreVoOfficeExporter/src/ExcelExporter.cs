using System;
using System.Drawing;
using System.IO;
using System.Runtime.InteropServices;
using BelreVo.Interop.ApplicationExporter;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.Excel;
using Microsoft.Office.Interop.Excel;
using Mode = BelreVo.Utilities.Atlas.Exporting.Mode;

namespace BelreVo.OfficeExporter
{
    /// <summary>
    ///     Application exporter for Microsoft Excel.
    /// </summary>
    [ClassInterface(ClassInterfaceType.AutoDual), ComVisible(true), Guid("93BC2954-4CF8-42D8-B8A8-FFDE8768CD69"),
     ProgId("BelreVo.ExcelExporter")]
    public class ExcelExporter : IApplicationExporter
    {
        /// <summary>
        ///     Exports an image to Excel.
        /// </summary>
        /// <param name="base64Image">Graphic as base 64 string.</param>
        /// <param name="exportMode">Export mode from <see cref="Mode" />.</param>
        /// <param name="filename">Optional: Filename used for Save As mode.</param>
        public void ExportImage(string base64Image, string exportMode, string filename = "")
        {
            // Inputs are cleaned before the mode is parsed, so the mode check and the file name
            // used by SaveAs both see the sanitized text.
            base64Image = Exporting.SanitizeInput(base64Image);
            exportMode = Exporting.SanitizeInput(exportMode);
            filename = Exporting.SanitizeInput(filename);

            var mode = Exporting.CheckValidMode(exportMode);
            var isExportMode = false;
            ExcelApplication excel = null;
            try
            {
                excel = GetExcelApplication();
                if (excel == null)
                {
                    throw new ApplicationExporterException("Failed to get or create Excel Application process.");
                }
                // The user's alert setting is kept here and put back in the finally block, so a
                // failed export leaves Excel's DisplayAlerts as it was found.
                isExportMode = excel.DisplayAlerts;
                // Alerts are turned off so that SaveAs over an existing file or closing a workbook
                // does not stop on a modal prompt.
                excel.DisplayAlerts = false;

                // Embed and Link show Excel and bring it to the front; SaveAs hides only an
                // instance this exporter started, so a user's open Excel is never hidden.
                if (Mode.Embed == mode || Mode.Link == mode)
                {
                    excel.Visible = true;
                    WinApi.SetForegroundWindow(excel.Hwnd);
                }
                else if (Mode.SaveAs == mode && excel.LaunchedProgrammatically)
                {
                    excel.Visible = false;
                }

                var b = Convert.FromBase64String(base64Image);
                using (var ms = new MemoryStream(b, 0, b.Length))
                {
                    // The image goes through the clipboard because the paste step reads from it;
                    // this replaces whatever the user had on the clipboard.
                    if (!Exporting.SetClipboard(Image.FromStream(ms)))
                    {
                        Log.Error("Failed to add image to Clipboard.");
                        throw new ApplicationExporterException("Failed to add image to clipboard.");
                    }

                    // The workbook is prepared after the clipboard is filled and before pasting,
                    // so the paste lands in the workbook that SaveAs will save.
                    PrepareExportWorkbook(excel, mode);

                    if (!excel.PasteIntoActiveCell())
                    {
                        Log.Error("Failed to paste image into ActiveWorksheet for Mode: " + mode);
                        throw new ApplicationExporterException(
                            "Failed to paste image into ActiveWorksheet for Mode: " + mode);
                    }
                    if (Mode.SaveAs == mode)
                    {
                        // On success the workbook is closed by the saved name; on failure the
                        // unsaved active workbook is closed without saving before the error is
                        // thrown.
                        if (SaveAsActiveWorkbook(excel, filename))
                        {
                            excel.CloseWorkbook(filename, true);
                        }
                        else
                        {
                            excel.CloseActiveWorkbook(false);
                            Log.Error("Failed to Save ActiveWorkbook as: " + filename);
                            throw new ApplicationExporterException("Failed to Save ActiveWorkbook as: " + filename);
                        }
                    }
                }
            }
            finally
            {
                if (excel != null)
                {
                    excel.DisplayAlerts = isExportMode;
                    // Excel is quit only after SaveAs and only if this exporter launched it, so an
                    // instance the user already had stays open.
                    if (Mode.SaveAs == mode && excel.LaunchedProgrammatically)
                    {
                        excel.Quit();
                    }
                }
            }
        }

        /// <summary>
        ///     Embed a file's contents to Excel.
        /// </summary>
        /// <param name="filePath"> The full path of the file to embed.</param>
        /// <param name="exportMode"> Export mode from <see cref="Mode" />.</param>
        /// <param name="fileName"> Optional: Filename used for Save As mode.</param>
        public void EmbedFile(string filePath, string exportMode, string fileName)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        ///     Embed stream as file content into Excel.
        /// </summary>
        /// <param name="fileContent"> The file's content as base64 string.</param>
        /// <param name="fileExtension">The file's extension.</param>
        /// <param name="exportMode"> Export mode from <see cref="Mode" />.</param>
        /// <param name="emailTitle"> Optional: Filename used for Save As mode.</param>
        public void EmbedFileFromStream(string fileContent, string fileExtension, string exportMode, string emailTitle)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        ///     Not available: Export text to default workbook.
        /// </summary>
        /// <param name="text">Text to export.</param>
        /// <param name="exportMode">Export mode from <see cref="Mode" />.</param>
        /// <param name="textFormat">Text format from <see cref="Exporting.TextFormat" />.</param>
        /// <param name="fileName">Save as file name if needed.</param>
        public void ExportText(string text, string exportMode, string textFormat, string fileName)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        ///     Gets the active or a new Excel instance.
        /// </summary>
        /// <returns>Excel Application instance.</returns>
        private static ExcelApplication GetExcelApplication()
        {
            // Any failure to attach to or start Excel is logged and returned as null; the caller
            // turns null into an exception.
            try
            {
                var excel = ExcelApplication.GetActiveApplication();
                if (excel != null)
                {
                    return excel;
                }

                excel = ExcelApplication.StartNewExcelInstance();
                return excel;
            }
            catch (Exception ex)
            {
                Log.Error("Failed to get Active/New Excel Application COM object.", ex);
                return null;
            }
        }

        /// <summary>
        ///     Adds new workbook if needed.
        /// </summary>
        /// <param name="excel"> Excel Application instance. </param>
        /// <param name="mode"> Export mode <see cref="Exporting" />. </param>
        private static void PrepareExportWorkbook(ExcelApplication excel, Mode mode)
        {
            // Embed reuses the open workbook; Link and SaveAs always add a new one, so SaveAs
            // never overwrites the user's current workbook.
            if (excel.ActiveWorkbook != null && !Mode.Link.Equals(mode) && !Mode.SaveAs.Equals(mode))
            {
                return;
            }

            var newWorkBook = excel.AddWorkbook(false);
            if (newWorkBook == null)
            {
                throw new ApplicationExporterException("Cannot add new workbook for Mode: " + mode);
            }
            // Only the reference is released; the new workbook stays open as the active workbook
            // for the paste.
            if (Marshal.IsComObject(newWorkBook)) Marshal.ReleaseComObject(newWorkBook);
        }

        /// <summary>
        ///     Saves the active workbook.
        /// </summary>
        /// <param name="excel"> Excel Application instance. </param>
        /// <param name="wrkBkName"> The new filename to save as. </param>
        /// <returns> True, if workbook saved as successfully. </returns>
        private static bool SaveAsActiveWorkbook(ExcelApplication excel, string wrkBkName)
        {
            var activeBook = excel.ActiveWorkbook;
            try
            {
                // The format comes from the extension, for example "report.xlsm" gives the
                // macro-enabled format; the conflict setting keeps this session's changes when
                // saving.
                activeBook.SaveAs(wrkBkName, GetFileFormat(wrkBkName),
                    ConflictResolution: XlSaveConflictResolution.xlLocalSessionChanges);
                return true;
            }
            catch (Exception ex)
            {
                Log.Error("Unable to Save Active Workbook as : " + wrkBkName, ex);
                return false;
            }
            finally
            {
                // The active workbook reference is released on both success and failure.
                if (activeBook != null && Marshal.IsComObject(activeBook))
                {
                    Marshal.ReleaseComObject(activeBook);
                }
            }
        }

        /// <summary>
        ///     Gets the file format for the workbook by its extension.
        /// </summary>
        /// <param name="wrkBkName">File name.</param>
        /// <returns>File format <see cref="XlFileFormat" />.</returns>
        private static XlFileFormat GetFileFormat(string wrkBkName)
        {
            // With no extension the old binary format is used, while an unknown extension such as
            // ".csv" falls to the Open XML format.
            if (!Path.HasExtension(wrkBkName))
            {
                return XlFileFormat.xlWorkbookNormal;
            }
            var ext = Path.GetExtension(wrkBkName);
            if (ext != null)
            {
                ext = ext.ToLower();
            }
            switch (ext)
            {
                case ".xls":
                    return XlFileFormat.xlWorkbookNormal;
                case ".xlsx":
                    return XlFileFormat.xlOpenXMLWorkbook;
                case ".xlsm":
                    return XlFileFormat.xlOpenXMLWorkbookMacroEnabled;
                default:
                    return XlFileFormat.xlOpenXMLWorkbook;
            }
        }
    }
}
