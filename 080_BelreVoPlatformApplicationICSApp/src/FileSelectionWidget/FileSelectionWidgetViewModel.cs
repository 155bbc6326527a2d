/*
 * A generic view model for choosing a file name, a target directory and a file type from the enum
 * T. These are exposed as observable properties for binding, together with a folder-browse
 * command. Validation uses IDataErrorInfo: the constructor registers the file-name and directory
 * checks with an InputValidator under their property names. The indexer then returns a property's
 * message and refreshes HasError from the overall Error. Subclasses can override the two virtual
 * checks and replace the type list through the protected FileTypes setter.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;

using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Core;

using GalaSoft.MvvmLight.Command;
using System.Windows.Input;
using System.IO;
using System.Collections;

namespace BelreVo.Platform.Application.ICS.Application.FileSelectionWidget
{
    public class FileSelectionWidgetViewModel<T> : ViewModelBase, IDataErrorInfo where T : struct
    {
        private readonly InputValidator _inputValidator;

        private readonly ObservableCollectionProperty<T> _fileTypes;
        private readonly ObservableProperty<T> _selectedFileType;

        private const string FileNamePropertyName = "FileName";
        protected readonly ObservableProperty<string> _fileName;

        private const string DirectoryPathPropertyName = "DirectoryPath";
        protected readonly ObservableProperty<string> _directoryPath;

        private const String FileNameInfoToolTipPropertyName = "FileNameInfoToolTip";
        protected readonly ObservableProperty<String> _fileNameInfoToolTip;

        private readonly RelayCommand _browseCommand;

        public const string HasErrorPropertyName = "HasError";
        private readonly ObservableProperty<bool> _hasError;

        public IEnumerable<T> FileTypes
        {
            get { return this._fileTypes; }
            // Replaces the collection's contents in place, so views bound to FileTypes keep the
            // same collection object.
            protected set { this._fileTypes.Reset(value); }
        }

        public T SelectedFileType
        {
            get { return _selectedFileType.Value; }
            set { _selectedFileType.Value = value; }
        }

        public String FileName
        {
            get { return this._fileName.Value; }
            set { this._fileName.Value = value; }
        }

        public String DirectoryPath
        {
            get { return this._directoryPath.Value; }
            set { this._directoryPath.Value = value; }
        }

        public String FileNameInfoToolTip
        {
            get { return this._fileNameInfoToolTip.Value; }
            set { this._fileNameInfoToolTip.Value = value; }
        }

        public ICommand BrowseCommand
        {
            get { return this._browseCommand; }
        }

        protected void BrowseCommandHandler()
        {
            var dialog = this.Services.GetService<IDialogServices>();
            String directoryPath = dialog.OpenFolderBrowserDialog(this.DirectoryPath);

            // When the dialog returns an empty string, DirectoryPath stays as it was.
            if (string.Empty != directoryPath)
            {
                this.DirectoryPath = directoryPath;
            }
        }

        protected FileSelectionWidgetViewModel(IServiceProvider services, IEnumerable<T> fileTypes)
            : base(services)
        {
            this._inputValidator = new InputValidator();

            // When fileTypes is null, every value of T is offered. Enum.GetValues throws if T is
            // not an enum type.
            this._fileTypes = this.CreateCollection<T>
            (
                "FileTypes",
                fileTypes ?? System.Enum.GetValues(typeof(T)).Cast<T>()
            );
            this._fileName = this.CreateProperty(FileNamePropertyName, string.Empty);
            this._directoryPath = this.CreateProperty(DirectoryPathPropertyName, string.Empty);
            // First() throws on an empty list, so fileTypes must contain at least one value. The
            // first entry becomes the default selection.
            this._selectedFileType = this.CreateProperty("SelectedFileType", this.FileTypes.First());
            this._fileNameInfoToolTip = this.CreateProperty(FileNameInfoToolTipPropertyName, String.Empty);
            this._browseCommand = new RelayCommand(this.BrowseCommandHandler);

            this._hasError = this.CreateProperty(HasErrorPropertyName, false);

            // The keys match the public property names, so the indexer's columnName lookups find
            // these validators.
            this._inputValidator.RegisterValidationField(FileNamePropertyName, this.ValidateFileName);
            this._inputValidator.RegisterValidationField(DirectoryPathPropertyName, this.ValidateDirectoryPath);

            // Changing the file name raises a change for DirectoryPath, so a bound view asks again
            // for that property's error. The export subclass's directory check depends on the file
            // name too.
            this._fileName.ValueChanged += (sender, args) => this.OnPropertyChanged(DirectoryPathPropertyName);
            this._directoryPath.ValueChanged += (sender, args) => this.OnPropertyChanged(FileNameInfoToolTipPropertyName);
        }

        protected virtual String ValidateFileName()
        {
            String ErrorMessage = String.Empty;

            if (this.FileName == string.Empty)
            {
                ErrorMessage = "Enter file name.";
            }

            // This check runs after the empty check, so its message wins; an empty name cannot
            // contain invalid characters anyway. FileName must not be null here, because Contains
            // would throw.
            if (Path.GetInvalidFileNameChars().Any(invalidChar => this.FileName.Contains(invalidChar)))
            {
                ErrorMessage = "Invalid character in file name.";
            }

            return ErrorMessage;
        }

        protected virtual String ValidateDirectoryPath()
        {
            String ErrorMessage = String.Empty;

            if (this.DirectoryPath == string.Empty)
            {
                ErrorMessage = "Enter directory path.";
            }

            if (Path.GetInvalidPathChars().Any(invalidChar => this.DirectoryPath.Contains(invalidChar)))
            {
                ErrorMessage = "Invalid character in directory path.";
            }

            return ErrorMessage;
        }

        public virtual Boolean FileExists()
        {
            // Invalid characters give false immediately, before Path.Combine can reject them.
            if (Path.GetInvalidFileNameChars().Any(invalidChar => this.FileName.Contains(invalidChar)) ||
                Path.GetInvalidPathChars().Any(invalidChar => this.DirectoryPath.Contains(invalidChar)))
            {
                return false;
            }

            string sFullPath = Path.Combine(this.DirectoryPath, this.FileName);
            // The extension comes from the enum value's ToString. For example, FileName a,
            // DirectoryPath C:\Out and a value named X check for C:\Out\a.X. The export subclass
            // instead uses the format's description.
            return File.Exists(String.Format("{0}.{1}", sFullPath, this.SelectedFileType));
        }

        #region IDataErrorInfo Members

        public string this[string columnName]
        {
            get
            {
                // Each time any column is queried, HasError is recomputed from the validator's
                // overall Error, so the getter changes state.
                this.HasError = (Error != string.Empty);

                return this._inputValidator[columnName];
            }
        }

        public Boolean HasError
        {
            get { return this._hasError.Value; }
            private set { this._hasError.Value = value; }
        }

        public string Error
        {
            get { return this._inputValidator.Error; }
        }

        #endregion IDataErrorInfo Members
    }
}
