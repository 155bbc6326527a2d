/*
 * Decodes a Base64 workbook, writes it to a new temporary file and passes that file's path to an
 * IWorksheetsFromFileInserter, which does the insertion. Each call gets its own randomly named
 * subdirectory under the temp path. The file inside it is named after the requested workbook name,
 * or Book if none is given. The file is deleted in a finally block whether insertion succeeds or
 * fails, and all file access goes through IFileSystem.
 */
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Abstractions;
using System.Threading.Tasks;

namespace BelreVo.Utilities.Office.OiRemote
{
    /// <summary>
    /// Inserts worksheets in a workbook into a legacy Excel application instance from a Base64-encoded Excel workbook.
    /// </summary>
    public class WorksheetsFromBase64Inserter : IWorksheetsFromBase64Inserter
    {
        private const string DefaultWorkbookName = "Book";

        private readonly IFileSystem _fileSystem;
        private readonly IWorksheetsFromFileInserter _worksheetsFromFileInserter;

        /// <summary>
        /// Inserts worksheets in a workbook into a legacy Excel application instance from a Base64-encoded Excel workbook.
        /// </summary>
        /// <param name="fileSystem"></param>
        public WorksheetsFromBase64Inserter(IFileSystem fileSystem, IWorksheetsFromFileInserter worksheetsFromFileInserter)
        {
            _fileSystem = fileSystem ?? throw new ArgumentNullException(nameof(fileSystem));
            _worksheetsFromFileInserter = worksheetsFromFileInserter ?? throw new ArgumentNullException(nameof(worksheetsFromFileInserter));
        }

        /// <inheritdoc />
        public async Task<IEnumerable<string>> InsertFromBase64Async(string base64File, InsertWorksheetOptions options = null)
        {
            // A null options object is replaced with the default, whose AddWorkbook is null, so
            // the file name falls back to Book.
            options = options ?? InsertWorksheetOptions.CreateDefault();

            // Invalid Base64 throws FormatException here, before any directory or file is created.
            byte[] excelFileBytes = Convert.FromBase64String(base64File);
            var strippedBase64 = new MemoryStream(excelFileBytes);
            var tempOutputFileName = GetWorkbookFilePathInTempSubdirectory(options);
            try
            {
                // The using block closes the stream before the inserter runs, so the file is fully
                // written and no longer held open when the inserter reads it.
                using (var outputFileStream = _fileSystem.FileStream.New(tempOutputFileName, FileMode.OpenOrCreate))
                {
                    OfficeLogger.Debug($"Writing temporary file to {tempOutputFileName}");
                    await strippedBase64.CopyToAsync(outputFileStream);
                }

                return _worksheetsFromFileInserter.InsertFromFileName(tempOutputFileName, options);
            }
            finally
            {
                OfficeLogger.Debug($"Deleting temporary file {tempOutputFileName}");
                // This runs after both a failed write and a failed insert. A name rejected by
                // GetWorkbookFilePathInTempSubdirectory throws before the try, so it never reaches
                // this point.
                _fileSystem.File.Delete(tempOutputFileName);
            }
        }

        private string GetWorkbookFilePathInTempSubdirectory(InsertWorksheetOptions options)
        {
            // The name becomes the file name inside the temp directory, so it must be a bare name.
            // "Q1.xlsx" passes, while "..\x.xlsx" or "sub/x" differ from GetFileName's result and
            // are rejected, as are "." and "..".
            var name = options.AddWorkbook?.Name ?? DefaultWorkbookName;
            if (name != _fileSystem.Path.GetFileName(name) || name == "." || name == "..")
            {
                throw new ArgumentException($"Workbook name '{name}' must be a plain file name.", nameof(options));
            }

            // A random folder name per call means two calls with the same workbook name get
            // different file paths.
            var uniqueFileName = _fileSystem.Path.GetRandomFileName();
            var containerTempDirectory = _fileSystem.Path.Combine(_fileSystem.Path.GetTempPath(), uniqueFileName);
            _fileSystem.Directory.CreateDirectory(containerTempDirectory);

            return _fileSystem.Path.Combine(containerTempDirectory, name);
        }
    }
}
