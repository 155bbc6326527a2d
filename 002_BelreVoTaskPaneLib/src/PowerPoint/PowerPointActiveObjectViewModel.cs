/*
 * Wraps one active-object selection for the selector list and sets its display text once, in the
 * constructor, from the object's type. Fields show their formula, graphs show their chart title,
 * linked items and slides show their own descriptive name, and any other type gets a fixed
 * fallback. The view model also exposes the wrapped object and a command that refreshes it.
 */
using System;
using System.Windows.Input;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office;
using BelreVo.Utilities.Office.PowerPoint;
using BelreVo.Interop.ALVATECChart;

namespace BelreVo.TaskPane.Lib.PowerPoint
{
    /// <summary>
    /// ViewModel object that is used to implement a PowerPoint AF in the AFPickerUserControl
    /// </summary>
    public class PowerPointActiveObjectViewModel : ViewModelBase
    {
        /// <summary>
        /// The underlying active object
        /// </summary>
        private IActiveObjectSelection _activeObjectSelection;

        /// <summary>
        /// Constructs a new ActiveObject for the given underlying object
        /// </summary>
        /// <param name="activeObjectSelection">ActiveObject</param>
        public PowerPointActiveObjectViewModel(IActiveObjectSelection activeObjectSelection)
        {
            _activeObjectSelection = activeObjectSelection;

            // When a cast below fails, DescriptiveName stays null; only the two linked cases log
            // the failure.
            switch (activeObjectSelection.Type)
            {
                case ActiveObjectSelectionType.Field:
                    {
                        var activeFieldSelection = activeObjectSelection as ActiveFieldSelection;
                        if (activeFieldSelection != null)
                        {
                            var parser = new ActiveFieldFormulaParser(activeFieldSelection);
                            DescriptiveName = "Formula: " + parser.FqlFormula;
                        }
                    }
                    break;
                case ActiveObjectSelectionType.ActiveGraph:
                    {
                        var agObject = activeObjectSelection as ActiveGraphSelection;
                        if (agObject != null)
                        {
                            var xml = new ChartXmlEditor(agObject.AGShape.OLEFormat.Object as ALVATECChart);
                            var displayTitle = "ActiveGraph";
                            var chartTitle = xml.GetChartTitle();
                            // A blank or whitespace title keeps the plain label: a title "Revenue"
                            // gives "ActiveGraph: Revenue", while a title of spaces gives
                            // "ActiveGraph".
                            if (!string.IsNullOrWhiteSpace(chartTitle))
                            {
                                displayTitle += ": " + chartTitle;
                            }
                            DescriptiveName = displayTitle;
                        }
                    }
                    break;
                case ActiveObjectSelectionType.PowerPointLinkedItem:
                    // Linked items and slides already carry a name, which is copied once here;
                    // later changes to that name do not reach this view model.
                    var linkedItem = activeObjectSelection as PowerPointLinkedItemSelection;
                    if (linkedItem == null)
                    {
                        TPLogger.Error("Active object isn't of type LinkedItemSelection.");
                        break;
                    }
                    DescriptiveName = linkedItem.DescriptiveName;
                    break;
                case ActiveObjectSelectionType.PowerPointLinkedSlide:
                    var linkedSlide = activeObjectSelection as LinkedSlideSelection;
                    if (linkedSlide == null)
                    {
                        TPLogger.Error("Active object isn't of type LinkedSlideSelection.");
                        break;
                    }
                    DescriptiveName = linkedSlide.DescriptiveName;
                    break;
                default:
                    // Any type without a case above gets this fixed label.
                    DescriptiveName = "Unknown Object";
                    break;
            }
        }

        /// <summary>
        /// The underlying active object
        /// </summary>
        public IActiveObjectSelection ActiveObject
        {
            // Only the constructor assigns the wrapped selection.
            get { return _activeObjectSelection; }
        }

        /// <summary>
        /// Command called when the user clicks the refresh icon that appears when the PowerPointActiveObjectViewModel is selected.
        /// </summary>
        private ICommand _refreshActiveObjectCommand;

        // ReSharper disable once InconsistentNaming
        public ICommand RefreshCommand
        {
            get
            {
                // Created on first read and then reused; the command ignores its parameter and
                // refreshes the wrapped object through the global CoiDirector without changing the
                // current context.
                return _refreshActiveObjectCommand ?? (_refreshActiveObjectCommand = new RelayCommand(o =>
                {
                    ContextSelectionCommon.RefreshWithoutContextChangePowerPoint(ActiveObject, Globals.CoiDirector);
                }));
            }
        }

        /// <summary>
        /// Display name of the active object.
        /// </summary>
        public string DescriptiveName
        {
            get { return _descriptiveName; }
            // The change notification is raised on every set, even when the value is unchanged.
            set { _descriptiveName = value; OnPropertyChanged("DescriptiveName"); }
        }
        private string _descriptiveName;

    }
}
