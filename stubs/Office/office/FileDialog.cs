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
        public FileDialog this[MsoFileDialogType Type] => new FileDialogClass(Type);
    }
}
