using System;
using System.Linq;
using System.Windows;
using BelreVo.Utilities.Office.Excel;
using Microsoft.Office.Interop.Excel;

namespace EvtaTra.UIControls
{
    /// <summary>
    /// A dialog holding cell pickers (CellRefPicker): each picker asks its window for the Excel
    /// application the cells are picked from and read in. When the dialog shows, its empty
    /// pickers take Excel's selection.
    /// </summary>
    public class RefCellPickerWindow : DMModalWindow
    {
        public RefCellPickerWindow() : this(IntPtr.Zero)
        {
        }

        public RefCellPickerWindow(IntPtr parentWindowHandle) : base(parentWindowHandle)
        {
            Loaded += OnPickerFormShown;
        }

        /// <summary>Each window gives its Excel; one that gives none has pickers that pick nothing.</summary>
        public virtual ExcelApplication CreateExcelAppAbstraction() => null;

        /// <summary>The dialog is shown: its empty pickers get the address of Excel's selection.</summary>
        protected virtual void OnPickerFormShown(object sender, RoutedEventArgs e)
        {
            var selection = CreateExcelAppAbstraction()?.GetApp().Selection as Range;
            if (selection == null) return;
            var address = selection.get_Address(true, true, XlReferenceStyle.xlA1, true);
            foreach (var picker in Pickers(this).Where(p => string.IsNullOrEmpty(p.Text)))
            {
                picker.Text = address;
            }
        }

        private static System.Collections.Generic.IEnumerable<CellRefPicker> Pickers(DependencyObject parent)
        {
            foreach (var child in LogicalTreeHelper.GetChildren(parent).OfType<DependencyObject>())
            {
                if (child is CellRefPicker picker) yield return picker;
                foreach (var inner in Pickers(child)) yield return inner;
            }
        }
    }
}
