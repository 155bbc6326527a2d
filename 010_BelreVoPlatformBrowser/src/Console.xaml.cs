/*
 * A window that lists ErrorData entries from an observable collection, exposed as ErrorCollection
 * for binding. Entries can be added or cleared through its methods, and the clear button empties
 * the same collection.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Collections.ObjectModel;

namespace BelreVo.Platform.Browser
{
    /// <summary>
    /// Interaction logic for Console.xaml
    /// </summary>
    public partial class Console : Window
    {
        private ObservableCollection<ErrorData> errors;

        public Console()
        {
            errors = new ObservableCollection<ErrorData>();

            InitializeComponent();
        }

        /// <summary>
        /// The window keeps the caller's collection itself, so entries added or cleared on either
        /// side appear in both.
        /// </summary>
        public Console(ObservableCollection<ErrorData> e)
        {
            errors = e;
            InitializeComponent();
        }

        public void Clear()
        {
            errors.Clear();
        }

        public void AddEntry(ErrorData.LogSeverity level, string message, string source, int line)
        {
            // ErrorData maps the severity through its lookup table, so a level missing from that
            // table throws KeyNotFoundException here.
            errors.Add(new ErrorData(level, message, source, line));
        }

        // Collection to bind to the window.
        public ObservableCollection<ErrorData> ErrorCollection
        {
            get { return errors; }
        }

        private void clear_Click(object sender, RoutedEventArgs e)
        {
            Clear();
        }
    }
}
