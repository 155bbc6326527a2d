/*
 * Shows a download's file name and a type description looked up in the Windows registry, then
 * records which of save, open or cancel the user picked and closes. Callers read `selection` once
 * the window has closed.
 */
using Microsoft.Win32;
using System;
using System.IO;
using System.Windows;

namespace BelreVo.Platform.Browser {
    public partial class DownloadDialog : Window {

        public DownloadAction selection;

        public DownloadDialog(string fileName) {
            InitializeComponent();
            // Starts as CANCEL so that closing the window without pressing any button reads as a
            // cancel.
            selection = DownloadAction.CANCEL;
            FileNameText.Text = "Name: " + fileName;
            FileTypeText.Text = "Type: " + GetFileType(fileName);
        }

        // Looks up the description that is registered for the file's extension
        private string GetFileType(string path) {
            // A path ending in a separator has an empty file name, so it is reported as a folder.
            if (string.IsNullOrEmpty(Path.GetFileName(path))) {
                return "Folder";
            }

            string extension = Path.GetExtension(path);
            // Follows the chain of default values under HKEY_CLASSES_ROOT: the extension's key
            // names a type key, whose default value may name another key, and so on. The last name
            // found is the description.
            RegistryKey key = Registry.ClassesRoot.OpenSubKey(extension);
            while (key != null) {
                string typeName = (string)key.GetValue(null);
                if (string.IsNullOrEmpty(typeName)) {
                    // The key has no default value, so a generic label such as ".xyz File" is
                    // used.
                    return extension + " File";
                }

                RegistryKey next = Registry.ClassesRoot.OpenSubKey(typeName);
                // Stops when the named key does not exist or is the key just read, so a key that
                // names itself cannot loop forever.
                if (next == null || next.Name.Equals(key.Name)) {
                    return typeName;
                }
                key = next;
            }
            return extension + " File";
        }

        private void ChooseAction(DownloadAction action) {
            selection = action;
            Close();
        }

        private void SaveButton_Click(object sender, RoutedEventArgs e) {
            ChooseAction(DownloadAction.SAVE);
        }

        private void OpenButton_Click(object sender, RoutedEventArgs e) {
            ChooseAction(DownloadAction.OPEN);
        }

        private void CancelButton_Click(object sender, RoutedEventArgs e) {
            ChooseAction(DownloadAction.CANCEL);
        }
    }
}
