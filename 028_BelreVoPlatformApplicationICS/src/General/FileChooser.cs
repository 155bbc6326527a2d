/*
 * Builds and shows the Microsoft.Win32 open or save dialog. A fixed table maps FileType values to
 * a FileTypeInfo holding a description, a default extension and a filter string. GetFileName
 * splits an optional initial path into folder and file name, creates the dialog, joins the filters
 * of the requested types in the order given, and shows the dialog. It returns the chosen path, an
 * empty string or null. TryGetFileTypeInfo exposes the same table to other callers.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows;
using Microsoft.Win32;
using System.IO;

namespace BelreVo.Platform.Application.ICS.General
{
    #region FileChooser Class

    public class FileChooser
    {
        public enum FileType
        {
            None,
            All,
            PDF,
            GIF,
            HTML,
            BMP,
            WMF,
            CSV,
            XML,
            JSON,
            TICK,
            ICS_CHART,
            ICS_CL
        };

        public enum DialogType
        {
            Open,
            Save
        };

        public class FileTypeInfo
        {
            public string Description { get; private set; }

            public string Extension { get; private set; }

            public string FileDialogFilter { get; private set; }

            /// <summary>
            /// Shortcut for the common case of one extension; it wraps that extension in a list.
            /// </summary>
            public FileTypeInfo(string description, string extension) : this(description, new List<string> { extension }) { }

            /// <summary>
            /// Builds the filter pair "description (patterns)|patterns". For "HTML Files" with html
            /// and htm, Extension is ".html" and the filter is "HTML Files (*.html,
            /// *.htm)|*.html;*.htm". For "All Files" with "*" it is "All Files (*.*)|*.*". A null
            /// description becomes empty.
            /// </summary>
            public FileTypeInfo(string description, IEnumerable<string> extensions)
            {
                this.Description = description ?? String.Empty;
                this.Extension = '.' + (extensions.FirstOrDefault() ?? String.Empty);
                this.FileDialogFilter = this.Description + " " +
                    "(*." + String.Join(", *.", extensions.ToArray()) + ")" +
                    "|*." + String.Join(";*.", extensions.ToArray());
            }
        }

        /// <summary>
        /// FileType.None has no entry, so lookups for it fail and InitFileDialogFileTypes leaves it
        /// out of the filter.
        /// </summary>
        private static IDictionary<FileType, FileTypeInfo> supportedFileTypes = new Dictionary<FileType, FileTypeInfo>
        {
            { FileType.All, new FileTypeInfo("All Files", "*") },
            { FileType.BMP, new FileTypeInfo("Bitmap Files", "bmp") },
            { FileType.CSV, new FileTypeInfo("CSV Files", "csv") },
            { FileType.GIF, new FileTypeInfo("GIF Files", "gif") },
            { FileType.HTML, new FileTypeInfo("HTML Files", new List<string> { "html", "htm" }) },
            { FileType.PDF, new FileTypeInfo("PDF Files", "pdf") },
            { FileType.WMF, new FileTypeInfo("MetaFiles", "wmf") },
            { FileType.XML, new FileTypeInfo("XML Document", "xml") },
            { FileType.JSON, new FileTypeInfo("JSON Document", "json") },
            { FileType.TICK, new FileTypeInfo("RT Tick File", "tick") },
            { FileType.ICS_CHART, new FileTypeInfo("Chart Document Files", "ics_chart") },
            { FileType.ICS_CL, new FileTypeInfo("Chart List Document Files", "ics_cl") }
        };

        public static bool TryGetFileTypeInfo(FileType type, out FileTypeInfo info)
        {
            return supportedFileTypes.TryGetValue(type, out info);
        }

        /// <summary>
        /// Any DialogType other than Open or Save yields null, and GetFileName then returns null.
        /// </summary>
        private static Microsoft.Win32.FileDialog
            CreateFileDialog(DialogType dlgType)
        {
            switch (dlgType)
            {
                case DialogType.Open:
                    return new Microsoft.Win32.OpenFileDialog();

                case DialogType.Save:
                    return new Microsoft.Win32.SaveFileDialog();

                // should never reach here
                default:
                    return null; 
            }
        }

        /// <summary>
        /// When the dialog or the type list is null, Filter and DefaultExt are left as they were.
        /// Types without a table entry are skipped and not counted, so separators and the
        /// default-extension choice depend only on recognised types. Example: [None, All, CSV]
        /// gives "All Files (*.*)|*.*|CSV Files (*.csv)|*.csv" and leaves DefaultExt unset, because
        /// the first recognised type is All.
        /// </summary>
        private static void
            InitFileDialogFileTypes(Microsoft.Win32.FileDialog dlg, IEnumerable<FileType> fileTypes)
        {
            if ( null == dlg )
            {
                return;
            }

            if ( null == fileTypes )
            {
                return;
            }

            StringBuilder sb = new StringBuilder();

            uint i = 0;

            FileTypeInfo fileTypeInfo = null;
            foreach (FileType type in fileTypes)
            {
                if (supportedFileTypes.TryGetValue(type, out fileTypeInfo) &&
                    null != fileTypeInfo) // safety check
                {
                    ++i;

                    if (1 == i &&
                        type != FileType.All)
                    {
                        // if we're on the first file type specified
                        // and it's not "All Files" then use this
                        // file type as default
                        // this mirrors what the lousy C# wrapping interface does
                        dlg.DefaultExt = fileTypeInfo.Extension;
                    }

                    if (i > 1)
                    {
                        // we're on the 2nd (or later) file type
                        // so insert filter separator
                        sb.Append("|");
                    }

                    sb.Append(fileTypeInfo.FileDialogFilter);                    
                }
            }

            // An empty list, or one with only unrecognised types, sets Filter to an empty string.
            dlg.Filter = sb.ToString();
        }

        // displays File Open or File Save Dialog

        public static string
            GetFileName(string         initialPath, // optional
                        IEnumerable<FileType> fileTypes,
                        DialogType dlgType)
        {
            // Returns null when no dialog could be created, the selected path after OK, and an
            // empty string when the dialog is dismissed or cannot be shown. A null initialPath
            // gives an empty initial folder and no preset file name.
            string directoryName = null;
            try
            {
                // Any exception here, such as an ArgumentException for invalid path characters,
                // leaves the folder empty.
                directoryName = Path.GetDirectoryName(initialPath);
            }
            catch ( Exception )
            { // ignore cases where unable to Path.GetDirectoryName 
            } 
            directoryName = directoryName ?? String.Empty;

            string fileName = null;
            try
            {
                // Only ArgumentException is caught here, unlike the broader catch above. Other
                // exceptions reach the caller.
                fileName = System.IO.Path.GetFileName(initialPath);
            }
            catch ( ArgumentException )
            { // ignore cases where unable to Path.GetFileName
            }
            fileName = fileName ?? String.Empty;

            // The dialog must exist before the folder, file name and filters are set on it.
            Microsoft.Win32.FileDialog dlg = CreateFileDialog(dlgType);

            if (null == dlg)
            {
                return null;
            }

            dlg.InitialDirectory = directoryName;
            if (!String.IsNullOrEmpty(fileName))
            {
                dlg.FileName = fileName; // then this overrides the initial dir
            }

            InitFileDialogFileTypes(dlg, fileTypes);

            try
            {
                // ShowDialog returns a nullable bool. A null result is treated like a cancel.
                if ( dlg.ShowDialog().GetValueOrDefault() )
                {
                    return dlg.FileName;
                }

                // empty string result indicates user cancelled out of the open dialog
                // without explicit cancel button (ex. use of typical X in top corner or ALT-F4)
                return String.Empty;
            }
            catch ( InvalidOperationException )
            {
                // File Browser is already open so can't open another instance
                return String.Empty;
            }
        }
    }
    #endregion
}
