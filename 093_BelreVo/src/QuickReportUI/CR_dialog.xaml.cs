using System.ComponentModel;
using System.Windows.Controls;
using System.Windows.Data;
using BelreVo.QRLib.Service;
using BelreVo.QRLib.UI;
using BelreVo.QRLib.UI.Controls;
using BelreVo.QRLib.Report;
using BelreVo.QRLib.Data;
using QuickReportUI;
using System;
using System.Collections.Generic;
using System.Windows;
using ListBox = System.Windows.Controls.ListBox;
using Binding = System.Windows.Data.Binding;

namespace QuickReportUI 
{
    /// Interaction logic for CR_dialog.xaml
    internal partial class CR_dialog 
    {
        public CR_dialog() 
        {
            InitializeComponent();
            Initialize(null, null, null);
        }

        public CR_dialog(OptCompanyReport optCompanyReport_, InvokeMode invokeMode, WidgetControllerSettings controllersettings) 
        {
            InitializeComponent();
            Initialize(optCompanyReport_, invokeMode, controllersettings);
        }

        //********************************************************************************
        void Initialize(OptCompanyReport optCompanyReport_, InvokeMode invokeMode, WidgetControllerSettings controllersettings_)
        {
			// When the report has settings, the widget mode is derived from their fqlMode.
			if (optCompanyReport_ != null && optCompanyReport_.settings != null)
				controllersettings_.Mode = FQLModeTools.FQLModeToWidgetMode(optCompanyReport_.settings.fqlMode);

            if (optCompanyReport_ == null)
                return;

            var fltparams  = new RemoteFctParams(optCompanyReport_.usefuelservice);

            // Companyreport alow this list of externalArguments
            var fltexternalArguments = new List<string>{"currency", "date", "sdate", "edate"};

            formulaBar.Initialize(this, controllersettings_, "CR_externalArguments", fltexternalArguments, fltparams, "CR_referencelookup", "");

            dldToCtrl.Init(optCompanyReport_);
            var fltvm = new CR_ViewModel(optCompanyReport_, invokeMode);

            // The view model loads its data only once the window has loaded, after the controls
            // exist.
            this.Loaded += (o, e) => {
                fltvm.Load(optCompanyReport_);
            };
            formulaBar.InitInterface(fltvm, crColumns, crLines);

            this.DataContext = fltvm;

            // Both handlers listen to every settings change and filter by property name.
            optCompanyReport_.settings.PropertyChanged += TimeAxisPropertyChanged;
            optCompanyReport_.settings.PropertyChanged += TransposedPropertyChanged;
            
            // Only the first identifier's name is used. With an empty list, the title from the
            // XAML stays.
            if (optCompanyReport_.LsIdentifier.Count != 0)
                Title = "Company Report for " + optCompanyReport_.LsIdentifier[0].name;

            udFrom.PeriodChanged  += PeriodChangedFrom;
            udFrom.PeriodLostFocus += PeriodLostFocus;
            udTo.PeriodChanged    += PeriodChangedTo;
            udTo.PeriodLostFocus += PeriodLostFocus;

            Closing += WindowClosing;
        }

        void WindowClosing(object sender, CancelEventArgs e)
        {
            // On closing, the view model is uninitialized and then the formula bar is disposed.
            CR_ViewModel.OnUniniDlg();
            formulaBar.Dispose();
        }
        //********************************************************************************
        internal CR_ViewModel CR_ViewModel { get { return DataContext as CR_ViewModel; } }
        //--------------------------------------------------------------------------------
        void OnIncDecNbEst(int incdec)
        {
            // When future years are hidden the estimate count is left unchanged. The caller still
            // forces FromTo mode.
            if (CR_ViewModel.settings.showFutureYears)
            {
                // The count that is edited depends on the period type: annual uses NbEstimateY,
                // semester uses NbEstimateH, and anything else uses NbEstimateQ. For example, with
                // NbEstimateQ at 0, a decrement gives -1, which is clamped back to 0.
                var fltnbest =  CR_ViewModel.settings.periodType == PeriodType.eYear    ? CR_ViewModel.settings.NbEstimateY :
                                CR_ViewModel.settings.periodType == PeriodType.eSemester  ? CR_ViewModel.settings.NbEstimateH : 
                                                                                            CR_ViewModel.settings.NbEstimateQ;
                fltnbest += incdec;
                if (fltnbest < 0)
                    fltnbest = 0;

                if (CR_ViewModel.settings.periodType == PeriodType.eYear)
                    CR_ViewModel.settings.NbEstimateY = fltnbest;
                else if (CR_ViewModel.settings.periodType == PeriodType.eSemester)
                    CR_ViewModel.settings.NbEstimateH = fltnbest;
                else CR_ViewModel.settings.NbEstimateQ = fltnbest;
            }
        }
        //--------------------------------------------------------------------------------
        // In case FromTo active (CR_ViewModel.settings.periodSlice == PeriodSlice.eFT) then
        //    - If the previous period is changed and its previous value was the "current" one => Will propagate only for the "to" period
        //    - The "to" period is specialy managed (#NextFuture et co)
        //==> To avoid Interal Errro in backend, we set the FromTo mode programmaticaly. 
        //    Else user can choose Peruiod and set Nb of "data" or "estimations" but no Partial data
        //    (because FromTo display with proper annotation1, recalculation and agregation is 
        //     handled in the across period, i.e. in the FromTo case, the QRLib make only the average which doesn't consider annotation1)
        void ForceFromToMode()
        {
            // periodSlice is written only when it differs from eFT.
            if (CR_ViewModel.settings.periodSlice != PeriodSlice.eFT)
                CR_ViewModel.settings.periodSlice = PeriodSlice.eFT;
        }
        /// <summary>
        /// An increment adds one estimate and any other operation removes one. FromTo mode is
        /// forced only after the count is updated.
        /// </summary>
        void PeriodChangedTo(object sender, UpDownPeriodControl.PeriodEventArgs e)
        {
            if (e.operation == UpDownPeriodControl.PeriodEventArgs.Operation.Increment)
                OnIncDecNbEst(1);
            else OnIncDecNbEst(-1);

            // Force FromTo after all the rest
            ForceFromToMode();
        }
        //-----------
        void PeriodChangedFrom(object sender, UpDownPeriodControl.PeriodEventArgs e)
        {
            ForceFromToMode();
        } 
        void PeriodLostFocus(object sender, EventArgs e)
        {
            ForceFromToMode();
        } 
        //--------------------------------------------------------------------------------
        void SwapPeriodChanged(UpDownPeriodControl udctrl, EventHandler<UpDownPeriodControl.PeriodEventArgs> rehRemove, EventHandler<UpDownPeriodControl.PeriodEventArgs> rehAdd)
        {
            // Both handlers are removed before one is added back, so the control always ends with
            // exactly one of the pair, however many times the axis flips. Removing a handler that
            // is not attached does nothing.
            udctrl.PeriodChanged -= rehRemove;
            udctrl.PeriodChanged -= rehAdd;
            udctrl.PeriodChanged += rehAdd;
        }
        //--------------------------------------------------------------------------------
        // In CompanyReport, when date are changed, values are recalc'd. Moreover there is a logic to detect the "current" date, delimiting
        // estimated data  =>  The function will decrement the number to estimated data.
        // Let's suppose dates  are "current" for both FROM and TO and the user increment the FROM date, the TO is decremented as it is estimated one
        // The PeriodChangedTo () does it.
        // *BUT*, if the time axis is changed and that the user increments the FROM date now appearing at the right, the TO date decrement
        // the OnIncDecNbEst will decrement agani NbEstimated => That is a BUG
        //
        // Handle the binding of increment/decrement functions when ascending order is modified,
        // The functions are bound with "order" in mind:  date axis is ascending => OnIncDecTo is bound to "udTo"
        //                                                date axis is desending => OnIncDecTo is bound to "udFrom"
        //
        void TimeAxisPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName != "ascendingTimeAxis") return;

            // When the axis is ascending, udFrom gets PeriodChangedFrom and udTo gets
            // PeriodChangedTo. When it is descending the pair is reversed, so the estimate count
            // always follows the control bound to settings.toPeriod.
            if (CR_ViewModel.settings.ascendingTimeAxis)
            {
                SwapPeriodChanged(udFrom, PeriodChangedTo, PeriodChangedFrom);
                SwapPeriodChanged(udTo, PeriodChangedFrom, PeriodChangedTo);
            }
            else
            {
                SwapPeriodChanged(udFrom, PeriodChangedFrom, PeriodChangedTo);
                SwapPeriodChanged(udTo, PeriodChangedTo, PeriodChangedFrom);
            }

            // The period bindings are also exchanged, so udFrom and udTo swap which settings
            // property they show when the axis direction changes.
            Binding bindFrom = BindingOperations.GetBinding(udFrom, UpDownPeriodControl.PeriodProperty);
            Binding bindTo = BindingOperations.GetBinding(udTo, UpDownPeriodControl.PeriodProperty);
            udFrom.SetBinding(UpDownPeriodControl.PeriodProperty, bindTo);
            udTo.SetBinding(UpDownPeriodControl.PeriodProperty, bindFrom);

        }
        //--------------------------------------------------------------------------------
        // Handle the swap of "Values" and "Under" lists (lines or columns)
        // By default Values = Lines and Under = Columns, if "Transpose" box is checked, Values becomes Columns and Under becomes Lines
        //   => switch the lists
        void TransposedPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName != "transposed")
                return;

            // The ItemsSource bindings of the two lists are exchanged, and then both lists are
            // refilled from the view model.
            Binding bindColumns = BindingOperations.GetBinding(crColumns, ItemsControl.ItemsSourceProperty);
            Binding bindLines = BindingOperations.GetBinding(crLines, ItemsControl.ItemsSourceProperty);
            crColumns.SetBinding(ItemsControl.ItemsSourceProperty, bindLines);
            crLines.SetBinding(ItemsControl.ItemsSourceProperty, bindColumns);
            CR_ViewModel.FillLsColumns();
            CR_ViewModel.FillLsLines();
        }
    }

    //************************************************************************************************
}
