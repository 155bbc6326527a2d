using BelreVo.OiRemote.Common.Interfaces;
using BelreVo.OiRemote.PrimitiveHandlers.Handlers.UserFileSystem;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces.UserFileSystem;
using Microsoft.Office.Core;
using System;

namespace BelreVo.OiRemote.PrimitiveHandlers.Services.UserFileSystem
{
    /// <inheritdoc />
    public class ShowDirectoryPickerPrimitiveService : IShowDirectoryPickerPrimitiveService
    {
        /// <summary>
        /// FileDialog.Show returns 0 when the user cancels and a non-zero value when a folder was
        /// chosen.
        /// </summary>
        private const int FileDialogCanceledResultCode = 0;

        private const string DefaultTitle = "Select a folder";

        private readonly IOfficeFileDialogFactory _officeFileDialogFactory;

        public ShowDirectoryPickerPrimitiveService(IOfficeFileDialogFactory officeFileDialogFactory)
        {
            _officeFileDialogFactory = officeFileDialogFactory;
        }
        /// <inheritdoc />
        public ShowDirectoryPickerPrimitiveResult ShowDirectoryPicker(ShowDirectoryPickerPrimitiveOptions options)
        {
            if (options == null)
            {
                throw new ArgumentNullException(nameof(options));
            }

            // Folder picker type, so SelectedItems holds a folder path rather than files.
            var folderPickerDialog = _officeFileDialogFactory.Create(MsoFileDialogType.msoFileDialogFolderPicker);

            // When StartIn is null the dialog keeps whatever initial folder it would otherwise
            // use.
            if (options.StartIn != null)
            {
                // The InitialFileName parameter of the FileDialog object specifies the initial folder.
                // This is important to note since the name can be misleading. We are not using an actual file name here.
                // More info can be found here: https://docs.microsoft.com/en-us/office/vba/api/Office.FileDialog.InitialFileName#remarks
                folderPickerDialog.InitialFileName = options.StartIn;
            }

            // The FileDialog.Title would have no effect on a FileDialogFilePicker but would be the window title
            // on a folder picker
            folderPickerDialog.Title = options.Title ?? DefaultTitle;

            // Show the dialog and determine whether OK was pressed.
            if (folderPickerDialog.Show() == FileDialogCanceledResultCode)
            {
                // Cancel was pressed.
                // Return back a canceled result
                return new ShowDirectoryPickerPrimitiveResult
                {
                    Canceled = true,
                    Data = null
                };
            }

            // SelectedItems is 1-based; a folder picker returns one folder, so item 1 is the whole
            // answer.
            var selectedFile = folderPickerDialog.SelectedItems.Item(1);

            return new ShowDirectoryPickerPrimitiveResult
            {
                Canceled = false,
                Data = new ShowDirectoryPickerPrimitiveResultData
                {
                    Path = selectedFile
                }
            };
        }
    }
}
