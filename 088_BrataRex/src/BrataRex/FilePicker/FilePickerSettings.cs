/*
 * Mutable holder for the picker's browser control, dispatcher, default path, extension filter,
 * close action and selection options; these are plain auto-properties without validation, so each
 * starts at null or its default.
 */
using BrataRex.FilePicker.Models;
using DMUtilities;
using QuavoTec;
using BelreVo.Utilities.Office.OfficeBrowserControlWrapper;
using System;

namespace BrataRex.FilePicker
{
    public class FilePickerSettings
    {
        public IOfficeBrowserControlWrapper BrowserControl { get; set; }
        public IDispatcherWrapper DispatcherWrapper { get; set; }
        public string DefaultFilePath { get; set; }
        public string FileExtFilter { get; set; }
        public Action OnClose { get; set; }
        public SelectionMode MultiSelect { get; set; }
        public SelectionType ViewType { get; set; }
    }
}
