/*
 * Saves application settings either as a dated backup in BackupDirectory or to a path the user
 * picks in a save dialog. Derived classes supply the directory, the writing and the confirmation.
 * Backup names the file from the dialog info's file name plus an eight-digit day stamp, saves it,
 * then prunes older backups with the same prefix down to the three newest.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using BelreVo.Utilities.Atlas;

namespace DMUtilities.StorageManager
{
    /// <summary>
    /// Represents Manager for saving and backup of app resources.
    /// </summary>
    public abstract class BackupSaveManager
    {
        private const char Delimiter = '_';

        private readonly SaveDialogInfo _dialogInfo;

        /// <summary>
        /// Creates new instance of the <see cref="BackupSaveManager"/> class.
        /// </summary>
        public BackupSaveManager(SaveDialogInfo dialogInfo)
        {
            _dialogInfo = dialogInfo;
        }

        public abstract string BackupDirectory { get; }

        public abstract bool SaveSettingsToFile(string fullFilename);

        public abstract void ShowExportConfirmationMessage(string filename);

        /// <summary>
        /// Builds &lt;name&gt;_&lt;yyyyMMdd&gt;&lt;extension&gt; inside BackupDirectory, so every
        /// backup taken on the same day gets the same path.
        /// </summary>
        public string GetBackupFileName(string filename)
        {
            string fileExtension = Path.GetExtension(filename);
            string yearMonthDayPart = $"{DateTime.Now:yyyyMMdd}";

            return Path.Combine(BackupDirectory, Path.GetFileNameWithoutExtension(filename) + Delimiter + yearMonthDayPart + fileExtension);
        }

        public virtual void Backup()
        {
            var fullFilename = GetBackupFileName(_dialogInfo.Filename);

            SaveSettingsToFile(fullFilename);
            // Cleanup runs whatever SaveSettingsToFile returned, and its errors are only logged.
            CleanUpBackups(fullFilename);
        }

        public virtual void Export()
        {
            var fullFilename = FileNameHelper.GetSaveFileName(_dialogInfo);
            // An empty result means the dialog was cancelled, so nothing is saved.
            if (System.String.IsNullOrEmpty(fullFilename))
            {
                return;
            }

            if (!SaveSettingsToFile(fullFilename))
            {
                return;
            }

            ShowExportConfirmationMessage(fullFilename);
        }

        private void CleanUpBackups(string fullFileName)
        {
            try
            {
                // Backup file name to search for.
                var configFileNameWithoutExtension = Path.GetFileNameWithoutExtension(fullFileName);
                // The prefix is the text before the first underscore of the backup name.
                var parts = configFileNameWithoutExtension.Split(Delimiter);
                var backupFilesNamePrefix = parts[0];

                DeleteExpiredFiles(backupFilesNamePrefix);
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }

        private void DeleteExpiredFiles(string prefix)
        {
            // Only names made of the prefix, an underscore, eight digits and .xml are considered.
            // Sorting the full paths descending puts the newest day stamps first, and Skip(3)
            // keeps those three.
            var backups = new Regex("^(" + prefix + "_)[0-9]{8}\\.xml$");
            var files = Directory.GetFiles(BackupDirectory)
                .Where(path => backups.IsMatch(Path.GetFileName(path)))
                .OrderByDescending(f => f)
                .Skip(3);

            DeleteFiles(files);
        }

        private void DeleteFiles(IEnumerable<string> filenames)
        {
            foreach (var filename in filenames)
            {
                try
                {
                    // Directory.GetFiles returns full paths, and Path.Combine returns a rooted
                    // second argument unchanged. A failed delete is logged and the remaining
                    // deletes still run.
                    File.Delete(Path.Combine(BackupDirectory, filename));
                }
                catch (Exception ex)
                {
                    Log.Error(ex);
                }
            }
        }
    }
}
