// Stands in for Office (Office): the application's file and folder dialog (Application.FileDialog[type]), and the
// class behind it. The stand-in host shows no dialogs and nobody answers one: Show returns 0, as when the user
// cancels, and nothing is selected.
using System.Collections;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Core
{
    [ComImport, Guid("5ECE3213-430F-4321-9B5B-75BE385DFAD9")]
    public interface FileDialog
    {
        string Title { get; set; }
        string InitialFileName { get; set; }
        bool AllowMultiSelect { get; set; }
        MsoFileDialogType DialogType { get; }
        FileDialogSelectedItems SelectedItems { get; }

        /// <summary>-1 when the user chose, 0 when the dialog was cancelled.</summary>
        int Show();

        /// <summary>The file types the dialog offers.</summary>
        FileDialogFilters Filters { get; }
    }

    [ComImport, Guid("1DD46045-B6B7-4E4F-A983-C32E1BC160AD")]
    public interface FileDialogFilters : IEnumerable
    {
        int Count { get; }
        FileDialogFilter Item(int Index);
        FileDialogFilter Add(string Description, string Extensions, [Optional] object Position);
        void Clear();
    }

    [ComImport, Guid("5F99872C-2D76-4188-847A-F949BFF44273")]
    public interface FileDialogFilter
    {
        string Description { get; }
        /// <summary>The patterns, such as "*.xlsx".</summary>
        string Extensions { get; }
    }

    public class FileDialogFilterClass : FileDialogFilter
    {
        public FileDialogFilterClass(string description, string extensions)
        {
            Description = description;
            Extensions = extensions;
        }

        public string Description { get; }
        public string Extensions { get; }
    }

    public class FileDialogFiltersClass : FileDialogFilters
    {
        private readonly List<FileDialogFilter> _filters = new List<FileDialogFilter>();

        public int Count => _filters.Count;

        public FileDialogFilter Item(int Index) => Index >= 1 && Index <= _filters.Count ? _filters[Index - 1] : throw new COMException("No filter " + Index + ".");

        public FileDialogFilter Add(string Description, string Extensions, [Optional] object Position)
        {
            var filter = new FileDialogFilterClass(Description, Extensions);
            if (Position is int at && at >= 1 && at <= _filters.Count)
                _filters.Insert(at - 1, filter);
            else
                _filters.Add(filter);
            return filter;
        }

        public void Clear() => _filters.Clear();

        public IEnumerator GetEnumerator() => _filters.ToArray().GetEnumerator();
    }

    [ComImport, Guid("B87409A8-7723-412F-ADE0-AB5373D70923")]
    public interface FileDialogSelectedItems : IEnumerable
    {
        int Count { get; }

        /// <summary>The path chosen, by its 1-based position.</summary>
        string Item(int Index);
    }

    public class FileDialogClass : FileDialog, FileDialogSelectedItems
    {
        private readonly List<string> _selected = new List<string>();

        public FileDialogClass(MsoFileDialogType type)
        {
            DialogType = type;
        }

        public string Title { get; set; } = "";
        public string InitialFileName { get; set; } = "";
        public bool AllowMultiSelect { get; set; }
        public MsoFileDialogType DialogType { get; }
        public FileDialogSelectedItems SelectedItems => this;
        /// <summary>
        /// Starts empty here; in Office the dialog comes with the application's default filters
        /// already listed.
        /// </summary>
        public FileDialogFilters Filters { get; } = new FileDialogFiltersClass();

        public int Show()
        {
            _selected.Clear();
            return 0;
        }

        public int Count => _selected.Count;

        public string Item(int Index) => Index >= 1 && Index <= _selected.Count ? _selected[Index - 1] : throw new COMException("Nothing was chosen.");

        public IEnumerator GetEnumerator() => _selected.ToArray().GetEnumerator();
    }

    /// <summary>Application.FileDialog[Type], a property that takes an argument.</summary>
    public sealed class FileDialogIndexer
    {
        private readonly KeyValuePair<string, string>[] _saveFormats;

        public FileDialogIndexer()
        {
            _saveFormats = new KeyValuePair<string, string>[0];
        }

        /// <summary>An application whose Save As dialog offers its file formats (description, pattern).</summary>
        public FileDialogIndexer(params KeyValuePair<string, string>[] saveFormats)
        {
            _saveFormats = saveFormats;
        }

        /// <summary>
        /// Each read builds a fresh dialog, so title, filters and choices set on an earlier one are
        /// gone; in Office the dialog's settings, filters among them, carry over between uses.
        /// </summary>
        public FileDialog this[MsoFileDialogType Type]
        {
            get
            {
                var dialog = new FileDialogClass(Type);
                if (Type == MsoFileDialogType.msoFileDialogSaveAs)
                    foreach (var format in _saveFormats)
                        dialog.Filters.Add(format.Key, format.Value);
                return dialog;
            }
        }
    }
}
