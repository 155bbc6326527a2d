using BelreVo.Interop.CoiDirector;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.CellRefPicker;
using BelreVo.Utilities.Office.Properties;
using Microsoft.Office.Interop.Excel;
using System;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.Windows.Interop;
using System.Windows.Media;

namespace BelreVo.Utilities.Office.Excel
{
    /// <summary>
    /// The ModelView class to help data placement
    /// </summary>
    internal class DataPlacementHelperViewModel : ViewModelBase
    {
        /// <summary>
        /// Overwrite or Insert Data in the selection made
        /// </summary>
        public RelayCommand OverwriteOrInsertDataCommand { get; set; }

        // state variables

        /// <summary>
        /// the undoable object that has been passed in from one of the functions like ApplyFormulas etc
        /// </summary>
        private readonly UndoInfo UndoInfo;
        private ExcelApplication ExcelRef { get; set; }
        private ICoiDirectorInternal Director { get; set; }
        private OutputData OutputData { get; set; }
        private Range TargetRange { get; set; }
        private bool UseManualCalculationMode { get; set; }
        private EventBasedCellRefMonitor ExcelMonitorRef { get; set; }

        /// <summary>
        /// The constructor sets the in-progress flag first and starts selection monitoring last, so
        /// every field the selection handler reads is already assigned when the first event
        /// arrives.
        /// </summary>
        public DataPlacementHelperViewModel(ExcelApplication excelRef, ICoiDirectorInternal director, OutputData outputData, Range targetRange, DataPlacementActions placementAction, bool useManualCalculation, UndoInfo undoInfo)
        {
            // Note: this must be done at the beginning. This will be used to
            // temporarily disable the toolbar.
            DataPlacementHelper.IsDataPlacementInProgress = true;

            // This is subscribed before PlacementAction is assigned, so setting it below already
            // raises change notices for the derived text, description, OK flag and icon.
            this.PropertyChanged += DataPlacementHelperViewModel_PropertyChanged;

            this.OverwriteOrInsertDataCommand = new RelayCommand(this.OnOverwriteOrInsertDataCommand);

            this.ExcelRef = excelRef;
            this.Director = director;
            this.OutputData = outputData;
            this.TargetRange = targetRange;
            this.PlacementAction = placementAction;
            this.UseManualCalculationMode = useManualCalculation;
            this.UndoInfo = undoInfo;

            // set up the monitoring to looking for selection change
            this.ExcelMonitorRef = new EventBasedCellRefMonitor(this.ExcelRef);
            this.StartSelectionChangeMonitoring();
        }

        /// <summary>
        /// Detach the events, and other cleanups
        /// </summary>
        protected override void OnDispose()
        {
            // When we're done with the Data Placement, we can go back to normal.
            DataPlacementHelper.IsDataPlacementInProgress = false;

            // Unsubscribe before disposing the monitor so no selection event reaches this object
            // once it is torn down.
            this.StopSelectionChangeMonitoring();

            this.ExcelMonitorRef.Dispose();
        }

        private void StartSelectionChangeMonitoring()
        {
            this.ExcelMonitorRef.SelectionChanged += this.ExcelMonitorRef_SelectionChanged;
        }

        private void StopSelectionChangeMonitoring()
        {
            this.ExcelMonitorRef.SelectionChanged -= this.ExcelMonitorRef_SelectionChanged;
        }

        private void ExcelMonitorRef_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Only cell selections move the target; shapes, charts and other selection types are
            // ignored and keep the previous target.
            if (e.SelectionInfo.Type != OfficeSelectionType.Cell)
            {
                return;
            }

            try
            {
                // If the user selected a new cell, we'll want to adjust the target range and
                // the corresponding data placement action.
                Range targetRange;
                // The helper recomputes both the action and the actual target range, which may
                // differ from the clicked cell; the UI shows the new action through the
                // PropertyChanged relay.
                PlacementAction = DataPlacementHelper.IsTargetSiteValid(this.ExcelRef, e.SelectionInfo.SelectedObject as Range, this.OutputData, out targetRange);

                // Selecting the adjusted range shows the user exactly which cells will be written.
                // This also fires another selection change, which is evaluated the same way.
                this.ExcelRef.SelectRange(targetRange);
                TargetRange = targetRange;
            }
            catch(Exception ex)
            {
                // Any failure while re-evaluating is logged only, so the previous target and
                // action stay in effect.
                Log.Error(ex);
            }
        }

        private void OnOverwriteOrInsertDataCommand(object param)
        {
            try
            {
                // no point trying to shuffle around Excel if the user does weird selections
                this.StopSelectionChangeMonitoring();

                Range overridenRange = TargetRange;

                DataPlacementHelper.OverwriteOrInsertData(this.ExcelRef, this.OutputData, this.Director, overridenRange, this.UseManualCalculationMode, this.UndoInfo);
                // Restores the selection the user had before placement started; it is skipped when
                // the write throws.
                DataPlacementHelper.OriginalSelection.Select();
            }
            catch (Exception ex )
            {
                Log.Error(ex);
            }
        }

        private void DataPlacementHelperViewModel_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName.Equals(nameof(this.PlacementAction)))
            {
                OnPropertyChanged(nameof(this.PlacementActionText));
                OnPropertyChanged(nameof(this.PlacementActionDescription));
                OnPropertyChanged(nameof(this.IsPlacementActionOK));
                OnPropertyChanged(nameof(this.PlacementActionIcon));
            }
        }

        /// <summary>
        /// This contains the computed flags to know what kind of action we have to do
        /// </summary>
        private DataPlacementActions _PlacementAction;
        public DataPlacementActions PlacementAction
        {
            get { return this._PlacementAction; }

            set
            {
                this._PlacementAction = value;
                OnPropertyChanged(nameof(this.PlacementAction));
            }
        }

        /// <summary>
        /// Indicates whether the data placement is OK to proceed with fill
        /// </summary>
        public bool IsPlacementActionOK
        {
            get
            {
                // Only NONE and OVERWRITE allow the fill; any other action disables the action
                // button in the window.
                return this.PlacementAction == DataPlacementActions.INSERT
                    || this.PlacementAction == DataPlacementActions.OVERWRITE;
            }
        }

        /// <summary>
        /// This is the Text representation of the enum flag value
        /// </summary>
        public string PlacementActionText
        {
            get
            {
                // Turns the enum name into the button label, e.g. OVERWRITE becomes "Overwrite".
                // The resource key below depends on this exact casing.
                return System.Threading.Thread.CurrentThread.CurrentCulture.TextInfo.ToTitleCase(this.PlacementAction.ToString().ToLower());
            }
        }


        /// <summary>
        /// This displays the descriptive text associated with the Placement Action
        /// </summary>
        public string PlacementActionDescription
        {
            get
            {
                // The key is built from the title-cased text, e.g. "PlacementActionOverwrite"; a
                // missing key yields null and an empty description.
                return Resources.ResourceManager.GetString("PlacementAction" + this.PlacementActionText);
            }
        }

        /// <summary>
        /// Placement Action Fixed Message Text
        /// </summary>
        public string PlacementActionFixedMessage 
        {
            get
            {
                return Resources.ResourceManager.GetString("PlacementActionFixedMessage");
            }
        }

        /// <summary>
        /// Display one of the system icons
        /// </summary>
        public ImageSource PlacementActionIcon
        {
            get
            {
                // Extract the system icons depending on the placement action
                var handle =
                    this.PlacementAction == DataPlacementActions.INSERT ?
                    SystemIcons.Information.Handle :
                    (this.PlacementAction == DataPlacementActions.OVERWRITE) ?
                        SystemIcons.Warning.Handle :
                        SystemIcons.Error.Handle;

                return Imaging.CreateBitmapSourceFromHIcon(
                    handle,
                    System.Windows.Int32Rect.Empty,
                    System.Windows.Media.Imaging.BitmapSizeOptions.FromWidthAndHeight(32, 32));
            }
        }
    }
}
