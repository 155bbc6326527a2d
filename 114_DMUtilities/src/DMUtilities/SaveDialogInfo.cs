/*
 * Holds the settings for a save-file dialog and combines the directory, file name and extension
 * into a full path.
 */
using System.IO;

namespace DMUtilities
{
    public class SaveDialogInfo
    {
        private const string DefaultTitle = "BelreVo -- Save File As";
        private const string DefaultFilter = "All Files (*.*)|*.*";

        /// <summary>
        /// Splits a full path, so C:\docs\a.xlsx gives file name a.xlsx, directory C:\docs and
        /// extension .xlsx, dot included.
        /// </summary>
        public SaveDialogInfo(string filePath, string filter = DefaultFilter, string title = DefaultTitle) :
            this(Path.GetFileName(filePath), Path.GetDirectoryName(filePath), filter, Path.GetExtension(filePath), title)
        {
        }

        public SaveDialogInfo(string fileName = "", string directory = @"C:\", string filter = DefaultFilter, string extension = "txt", string title = DefaultTitle)
        {
            Filename = fileName;
            Directory = directory;
            Filter = filter;
            Extension = extension;
            Title = title;
        }

        public string Filename { get; }

        public string Directory { get; }

        public string Extension { get; set; }

        public string Filter { get; set; }

        public string Title { get; }

        /// <summary>
        /// ChangeExtension accepts Extension with or without a leading dot, so a.xlsx with
        /// extension csv in C:\out gives C:\out\a.csv.
        /// </summary>
        public string FullPath => Path.Combine(Directory, Path.ChangeExtension(Filename, Extension));
    }
}
