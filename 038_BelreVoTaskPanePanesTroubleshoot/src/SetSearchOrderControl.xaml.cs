/*
 * Reads the workbook's =FDS search order through a "LEO.Macro" event named GET_SEARCH_ORDER and
 * binds it to SearchOrderWindowPanel through a SetSearchOrderObject. On Update it sends the chosen
 * value back with SET_SEARCH_ORDER, reads the order again, logs the direction text matching what
 * was read back, and closes. Reset only changes the bound choice to ColumnWise, and Cancel closes
 * without sending anything.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using BelreVo.Interop.CoiEvent;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.Troubleshooting.ViewModel;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Panes.Troubleshooting
{
    /// <summary>
    ///   Interaction logic for SetSearchOrderControl.xaml
    /// </summary>
    public partial class SetSearchOrderControl
    {
        /// <summary>
        /// Static, so every instance shares it; each constructor replaces it, and after that the
        /// handlers of all instances read the newest one.
        /// </summary>
        private static SetSearchOrderObject _searchOrderSetting;

        /// <summary>
        /// InitializeComponent must run first because it creates SearchOrderWindowPanel, which
        /// InitializeSearchOrder uses as the binding target.
        /// </summary>
        public SetSearchOrderControl()
        {
            InitializeComponent();
            InitializeSearchOrder();
        }

        public static SidebarSearchOrderSettings SearchOrder
        {
            get
            {
                var searchActionCode = new CoiEventImplClass
                {
                    ActionID = "LEO.Macro"
                };
                searchActionCode.SetProperty("NAME", "GET_SEARCH_ORDER");
                Globals.CoiDirector.PostCoiEvent(searchActionCode);

                // RESULT is read from the same event object after posting. It must hold a boxed
                // short, since unboxing any other boxed type, such as int, throws
                // InvalidCastException.
                return (SidebarSearchOrderSettings) (short) searchActionCode.GetProperty("RESULT");
            }
            private set
            {
                var searchOrderVal = (short) value;
                // If the event object does not expose ICoiEvent, the as-cast gives null and the
                // value is not sent, with no error raised.
                var returnCodeRetrieved = new CoiEventImplClass() as BelreVo.Interop.CoiDirector.ICoiEvent;
                if (returnCodeRetrieved != null)
                {
                    returnCodeRetrieved.ActionID = "LEO.Macro";
                    returnCodeRetrieved.SetProperty("NAME", "SET_SEARCH_ORDER");
                    returnCodeRetrieved.SetProperty("PARAMETERS", searchOrderVal);
                    Globals.CoiDirector.PostCoiEvent(returnCodeRetrieved);
                }
            }
        }

        private void InitializeSearchOrder()
        {
            _searchOrderSetting = new SetSearchOrderObject
            {
                SearchOption = SearchOrder
            };

            SearchOrderWindowPanel.DataContext = _searchOrderSetting;
        }

        private void ResetSearchOrder()
        {           
            // Only the bound object changes; the stored order stays as it was until Update sends
            // it.
            _searchOrderSetting.SearchOption = SidebarSearchOrderSettings.ColumnWise;
        }

        private void Update_OnClick(object sender, RoutedEventArgs e)
        {
            try
            {
                SearchOrder = _searchOrderSetting.SearchOption;
                // This switch uses a second GET_SEARCH_ORDER round trip rather than the local
                // choice, so the log shows the value read back.
                switch (SearchOrder)
                {
                    case SidebarSearchOrderSettings.ColumnWise:
                        TreeLogViewModel.Current.AddMessage(Constants.VerticalSearchDirection);
                        break;
                    case SidebarSearchOrderSettings.RowWise:
                        TreeLogViewModel.Current.AddMessage(Constants.HorizontalSearchDirection);
                        break;
                    case SidebarSearchOrderSettings.AlwaysColumnWise: 
                        {
                            TreeLogViewModel.Current.AddMessage(Constants.AlwaysVerticalSearchDirection);
                        }
                        break;

                    case SidebarSearchOrderSettings.AlwaysRowWise:
                        {
                            TreeLogViewModel.Current.AddMessage(Constants.AlwaysHorizontalSearchDirection);
                        }
                        break;
                    // Any other value throws here; the catch below logs it and no direction text
                    // is written.
                    default:
                       throw new ArgumentOutOfRangeException();
                }

            }
            catch (Exception ex)
            {
                Log.Info("Exception on Update", ex);
            }
            finally
            {
                // Runs after both success and failure, so the control closes even when sending or
                // logging throws.
                Close();
            }
        }

        private void Reset_OnClick(object sender, RoutedEventArgs e)
        {
            try
            {
                ResetSearchOrder();
            }
            catch (Exception ex)
            {
                Log.Info("Exception in Reset", ex);
            }
        }

        private void Cancel_OnClick(object sender, RoutedEventArgs e)
        {
            try
            {
                Close();
            }
            catch (Exception ex)
            {
                Log.Info("Exception in Cancel", ex);
            }
        }
    }
}
