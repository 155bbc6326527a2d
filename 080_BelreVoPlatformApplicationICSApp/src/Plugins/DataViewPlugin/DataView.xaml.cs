using System;
using System.CodeDom.Compiler;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Markup;
using System.Windows.Media;

using BelreVo.Platform.Application.ICS.Application.Dialogs;
using BelreVo.Platform.Application.ICS.Application.Dialogs.DecimalSelection;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.LoggerExtensions;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.DataViewPlugin;

using log4net;
using LoggerExtensions = BelreVo.Platform.Application.ICS.Core.LoggerExtensions.LoggerExtensions;

using NativeColor = System.Drawing.Color;
using NativeFont = System.Drawing.Font;
using NativeFontDialog = System.Windows.Forms.FontDialog;
using NativeFontFamily = System.Drawing.FontFamily;
using WindowsDialogResult = System.Windows.Forms.DialogResult;
using WindowsFontStyle = System.Drawing.FontStyle;
using BelreVo.Platform.Application.ICS.Application.Plugins.DataViewPlugin;

namespace BelreVo.Platform.Application.ICS.Application.Plugins.DataViewPlugin
{
    /// <summary>
    /// Derived class of UserControl to support the creation of datatables/spreadsheets from the DataTable
    /// structure and indicated columnsList.
    /// The dataTable is reference in Viewmodel.Data
    /// </summary>
    public class DataView : UserControl, IComponentConnector
    {
        private static readonly ILog Log = LogManager.GetLogger(typeof(DataView));
        // View model/////////////////////

        private DataViewPluginViewModel _viewModel;

        /// <summary>
        /// Constructor
        /// </summary>
        public DataView()
        {
            this.InitializeComponent();

            // The datacontext won't necessarily be present at initialization, but when it does, we will need
            // to link up the viewmodel and the control.
            DataContextChanged += OnDataContextChanged;
        }

        /// <summary>
        /// Event triggered when the datacontext of a control has changed.
        /// </summary>
        /// <param name="sender">Sender of the event.</param>
        /// <param name="args">events arguments.</param>
        private void OnDataContextChanged(object sender, DependencyPropertyChangedEventArgs args) {
            if(args.OldValue == args.NewValue) {
                return;
            }
            if(!(args.NewValue is DataViewPluginViewModel)) {
                this.dataGrid.ItemsSource = null;
                DataGridColumnsBehavior.SetBindableColumns(this.dataGrid, null);
                // If we've lost our view model, then we needn't follow it into battle any
                // further, so just return.
                this._viewModel = null;
                return;
            }
            this._viewModel = (DataViewPluginViewModel)args.NewValue;
            this._viewModel.NewViewAttatched();
            this.dataGrid.ItemsSource = this._viewModel.Data.DefaultView;
            DataGridColumnsBehavior.SetBindableColumns(this.dataGrid, this._viewModel.ColumnCollection);
        }

        #region Event Handlers for Commands

        /// <summary>
        /// Handles the data view commands like export, delete and show series.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="args">Command arguments</param>
        private void CommandHandler(object sender, ExecutedRoutedEventArgs args) {
            Object param = null;
            if (args.Command == DataViewCommands.SetSeriesVisiblity || args.Command == DataViewCommands.DeleteSeries ||
                args.Command == DataViewCommands.ModifyAxis) {
                param = this.GetSelectedColumns().Select(col => ((Binding)col.Binding).Path.Path);
            }
            else if (args.Command == DataViewCommands.Export) {
                var path =
                    FileChooser.GetFileName(
                        "Data View Export", 
                        new List<FileChooser.FileType> { FileChooser.FileType.CSV, FileChooser.FileType.CSV },
                        FileChooser.DialogType.Save);

                if (string.IsNullOrEmpty(path)) {
                    return;
                }
                param = path;
            }

            var message = String.Empty;
            if(!this._viewModel.CommandHandler(args, param, ref message)) {
                MessageBox.Show(message, IcsApplicationStrings.InteractiveChartingDefaultDialogTitle, MessageBoxButton.OK, MessageBoxImage.Hand);
            }
        }

        ///<summary>
        /// Shows the additional columns menu when a single column with optional report data is selected.
        ///</summary>
        ///<param name="sender">Item sender.</param>
        ///<param name="args">Routed event arguments.</param>
        private void ContextMenu_Opening( object sender, RoutedEventArgs args )
        {
            var columns = this.GetSelectedColumns().Select(col => ((Binding)col.Binding).Path.Path);
            AdditionalColumnsMenu.ItemsSource = null;
            AdditionalColumnsMenu.Visibility = Visibility.Collapsed;

            if( columns.Count() != 1 )
            {
                return ;
            }

            var column = columns.First();
            var OptionalData = this._viewModel.ReportViewOptionalDataInfo.FirstOrDefault(kvp => kvp.Key == column).Value;

            if (OptionalData == null) {
                return;
            }

            if( OptionalData.Any() )
            {
                AdditionalColumnsMenu.ItemsSource = OptionalData;
                AdditionalColumnsMenu.Visibility  = Visibility.Visible;
            }
        }

        ///<summary>
        /// Selects every cell of the currently selected columns.
        ///</summary>
        ///<param name="sender">Item sender.</param>
        ///<param name="args">Routed event arguments.</param>
        private void SelectColumn_Click( object sender, RoutedEventArgs args )
        {
            var columns = this.GetSelectedColumns();

            // This deselects all cells imcluding previous selection, too bad
            // cant select and deselect in this menuitem
            this.dataGrid.SelectedCells.Clear();

            foreach( var col in columns )
            {
                for( int r = 0; r < this.dataGrid.Items.Count; r++ )
                {
                    this.dataGrid.SelectedCells.Add( new DataGridCellInfo( this.dataGrid.Items[r], col ) );
                }
            }
        }

        /// <summary>
        /// Event handler for decimal format.
        /// </summary>
        /// <param name="sender">Item sender.</param>
        /// <param name="args">Routed event arguments.</param>
        private void DecimalFormat_Click( object sender, RoutedEventArgs args )
        {
            var columns = this.GetSelectedColumns();
            int currentPrecision = 2;
            string columnTag = ( ( MenuItem )sender ).Tag.ToString();

            if( columnTag == "1" || columnTag == "2" || columnTag == "3" )
            {
                currentPrecision = int.Parse( columnTag );
            }
            else if( columnTag == "Other" )
            {
                if( columns.Any() ) // try to get current precision indicated by current column
                {
                    var binding = ( Binding )columns.First().Binding;
                    currentPrecision = this._viewModel.GetDecimalPrecision( binding.Path.Path );
                }

                var dlg = new DecimalSelectionDialogViewModel( currentPrecision, this._viewModel.ServiceProvider );

                var dlgShell = new DialogShell()
                {
                    DataContext = dlg
                };

               bool? res = dlgShell.ShowDialog();

                if( res.GetValueOrDefault() )
                {
                    currentPrecision = dlg.Precision;
                }
                else
                {
                    return;
                }
            }

            foreach( var col in columns )
            {
                var binding = ( Binding )col.Binding;
                this._viewModel.SetDecimalPrecision( binding.Path.Path, currentPrecision );
                var newBinding = new Binding( binding.Path.Path );
                col.Binding = newBinding;
            }
        }

        /// <summary>
        /// handle the font click event
        /// </summary>
        /// <param name="sender">the sender.</param>
        /// <param name="args">Command arguments</param>
        private void Font_Click( object sender, RoutedEventArgs args )
        {
            var fontDlg = new NativeFontDialog();
            bool usingFirstColumn = false;

            foreach( var col in this.GetSelectedColumns() )
            {
                if( !usingFirstColumn )
                {
                    usingFirstColumn = true;
                    fontDlg.Font = new NativeFont( col.FontFamily.Source, ( float )col.FontSize );
                    fontDlg.ShowEffects = false;

                    // if user hit cancel on first column, quit
                    if( fontDlg.ShowDialog() == WindowsDialogResult.Cancel )
                    {
                        break;
                    }
                }

                col.FontFamily = new System.Windows.Media.FontFamily( fontDlg.Font.Name );
                col.FontSize = ( double )fontDlg.Font.Size;
                col.FontStyle = fontDlg.Font.Italic ? System.Windows.FontStyles.Italic : System.Windows.FontStyles.Normal;
                col.FontWeight = fontDlg.Font.Bold ? System.Windows.FontWeights.Bold : System.Windows.FontWeights.Regular;
            }
            this.dataGrid.Items.Refresh();
        }
        /// <summary>
        /// handle the click event for printing the datagrid.
        /// </summary>
        /// <param name="sender">the sender.</param>
        /// <param name="args">Command arguments</param>
        private void print_click( object sender, RoutedEventArgs args )
        {
            this.PrintDataTable();
        }

        private void PrintDataTable()
        {
            try
            {
                this.PrintDataTableImpl();
            }
            catch( Exception ex )
            {
                var dlgServices = this._viewModel.ServiceProvider.GetServiceOrThrow<IDialogServices>();
                Log.LogException( ex );
                dlgServices.LaunchMessageBox( ex.Message, MessageBoxButton.OK, MessageBoxImage.Hand );
            }
        }

        private void PrintDataTableImpl()
        {
            PrintDialog printDlg = new PrintDialog();
            if (printDlg.ShowDialog() == true) { 
                // Make a grid to draw data table on
                Grid gridPrint = new Grid();

                // Make a listview to hold the data table columns and data
                ListView lvPrintDataTable = new ListView();
                lvPrintDataTable.ItemsSource = this._viewModel.Data.DefaultView;

                // Make the gridview that will assist in making columns
                GridView gv = new GridView();
                lvPrintDataTable.View = gv;

                // columns creation and layout code
                const int maxWidth = 120;
                const int minWidth = 60;

                foreach (var item in this._viewModel.ColumnCollection) {

                    string header = (string)item.Header;
                    string member = ((Binding) item.Binding).Path.Path;

                    if (!String.IsNullOrEmpty(header)) {
                        GridViewColumn g = new GridViewColumn();

                        System.Windows.Controls.TextBlock fakeTextBlock = new System.Windows.Controls.TextBlock();
                        fakeTextBlock.TextWrapping = TextWrapping.WrapWithOverflow;
                        fakeTextBlock.Text = header;
                        fakeTextBlock.Measure(new System.Windows.Size(Double.PositiveInfinity, Double.PositiveInfinity));
                        fakeTextBlock.Arrange(new System.Windows.Rect(0, 0, fakeTextBlock.DesiredSize.Width, fakeTextBlock.DesiredSize.Height));

                        g.Header = fakeTextBlock;
                        g.Width = fakeTextBlock.ActualWidth > maxWidth ? maxWidth : fakeTextBlock.ActualWidth <= minWidth ? minWidth: fakeTextBlock.ActualWidth;

                        foreach (var datum in this._viewModel.Data.Columns) {
                            if (((DataColumn)datum).ColumnName.Equals(member)) {
                                g.DisplayMemberBinding = item.Binding;
                            }
                        }
                        gv.Columns.Add(g);
                    }
                }

                gridPrint.Children.Add(lvPrintDataTable);

                gridPrint.Measure(new System.Windows.Size(Double.PositiveInfinity, Double.PositiveInfinity));
                var desiredSize = gridPrint.DesiredSize;
                gridPrint.Arrange(new System.Windows.Rect(0, 0, desiredSize.Width, desiredSize.Height));

                DataViewPaginator paginator = new DataViewPaginator(gridPrint);
                paginator.PageSize = new System.Windows.Size(printDlg.PrintableAreaWidth, printDlg.PrintableAreaHeight);

                printDlg.PrintDocument(paginator, "Dataview");
            }
        }


        #endregion Event Handlers for Commands

        /// <summary>
        /// Gets the selected columns from the data grid.
        /// A selected column is a non-empty selected cell using this grid
        /// </summary>
        /// <returns>List of selected DataGridTextColumns</returns>
        /// <exception cref="InvalidConstraintException">Thrown when a non-text column was found selected</exception>
        private List<DataViewPluginViewModel.SortableDataGridTextColumn> GetSelectedColumns() {
            var selected = new List<DataViewPluginViewModel.SortableDataGridTextColumn>();
            foreach (var item in this.dataGrid.SelectedCells) {
                var col = item.Column as DataViewPluginViewModel.SortableDataGridTextColumn;

                if (col == null) {
                    // Totally invalid state of the world, throw an error.
                    throw new InvalidConstraintException("Somehow, a column other than a text column made its way into the dataView's grid");
                }

                if (!selected.Contains(col)) {
                    selected.Add(col);
                }
            }
            return selected;
        } // GetSelectedColumns()

        /// <summary>
        /// InitializeComponent
        /// </summary>
        [GeneratedCode( "PresentationBuildTasks", "4.0.0.0")]
        [DebuggerNonUserCode]
        public void InitializeComponent()
        {
            if (_contentLoaded) {
                return;
            }
            _contentLoaded = true;
            Uri resourceLocater = new Uri("/ICS_Application;component/plugins/dataviewplugin/dataview.xaml", UriKind.Relative);
            System.Windows.Application.LoadComponent(this, resourceLocater);
        }

       /// <summary>
       /// The Data View control component that will be attached to a JSDataview that we get back from the ICS(R) Engine.
       /// </summary>
        [SuppressMessage("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")]
        internal DataView View;
        // field
        /// <summary>
        /// The data grid containing the DataViewPluginControl
        /// </summary>
        [SuppressMessage("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")]
        internal System.Windows.Controls.DataGrid dataGrid;

        // field
        /// <summary>
        /// Additional columns menu to display additional/optional data columns in report view
        /// </summary>
        [SuppressMessage("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")]
        internal MenuItem AdditionalColumnsMenu;

        private bool _contentLoaded;

        /// <summary>
        /// ConnectorInit
        /// </summary>
        [DebuggerNonUserCode]
        [EditorBrowsable( EditorBrowsableState.Never ), GeneratedCode("PresentationBuildTasks", "4.0.0.0")]
        [SuppressMessage( "Microsoft.Performance", "CA1800:DoNotCastUnnecessarily" )]
        [SuppressMessage( "Microsoft.Design", "CA1033:InterfaceMethodsShouldBeCallableByChildTypes" )]
        [SuppressMessage( "Microsoft.Maintainability", "CA1502:AvoidExcessiveComplexity" )]
        void System.Windows.Markup.IComponentConnector.Connect(int connectionId, object target)
        {
            switch (connectionId) {
            case 1:
                this.View = (DataView)target;
                return;
            case 2:
                ((CommandBinding)target).Executed += CommandHandler;
                return;
            case 3:
                ((CommandBinding)target).Executed += CommandHandler;
                return;
            case 4:
                ((CommandBinding)target).Executed += CommandHandler;
                return;
            case 5:
                ((CommandBinding)target).Executed += CommandHandler;
                return;
            case 6:
                ((CommandBinding)target).Executed += CommandHandler;
                return;
            case 7:
                this.dataGrid = (System.Windows.Controls.DataGrid)target;
                this.dataGrid.ContextMenuOpening  += this.ContextMenu_Opening;
                return;
            case 8:
                ( ( System.Windows.Controls.MenuItem )target ).Click += this.SelectColumn_Click;
                return;
            case 9:
                ( ( System.Windows.Controls.MenuItem )target ).Click += this.DecimalFormat_Click;
                return;
            case 10:
                ( ( System.Windows.Controls.MenuItem )target ).Click += this.DecimalFormat_Click;
                return;
            case 11:
                ( ( System.Windows.Controls.MenuItem )target ).Click += this.DecimalFormat_Click;
                return;
            case 12:
                ( ( System.Windows.Controls.MenuItem )target ).Click += this.DecimalFormat_Click;
                return;
            case 13:
                this.AdditionalColumnsMenu = ( System.Windows.Controls.MenuItem )target;
                return;
            case 14:
                ( ( System.Windows.Controls.MenuItem )target ).Click += this.Font_Click;
                return;
            case 15:
                ( ( System.Windows.Controls.MenuItem )target ).Click += this.print_click;
                return;
            default:
                this._contentLoaded = true;
                return;
            }
        }
    }
}
