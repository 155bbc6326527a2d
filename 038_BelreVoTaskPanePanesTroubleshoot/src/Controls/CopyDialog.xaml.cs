/*
 * Modal dialog that asks which cache to use, XML or sheet, and callers read Result once it closes.
 * Result starts as Unselected and only the confirm handler changes it, so a close through Cancel
 * leaves Unselected and lets the caller tell cancelling apart from a choice.
 */
using System;
using System.Windows;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Controls;
using BelreVo.TaskPane.Panes.Troubleshooting.ViewModel;

namespace BelreVo.TaskPane.Panes.Troubleshooting.Controls
{
    /// <summary>
    /// Interaction logic for CopyDialog.xaml
    /// </summary>
    public partial class CopyDialog : ModalDialog
    {
        #region Private variables

        private ActionHandlerViewModel.CacheSheetSelection _result;

        #endregion

        public CopyDialog()
        {
            try
            {
                InitializeComponent();
                // XML is preselected, so confirming without touching the options yields Xml.
                XMLcache.IsChecked = true;
                Result = ActionHandlerViewModel.CacheSheetSelection.Unselected;
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        public ActionHandlerViewModel.CacheSheetSelection Result
        {
            get { return _result; }
            set { _result = value; }
        }

        private void CacheSelected(object sender, RoutedEventArgs e)
        {
            // If neither option is checked, Result stays Unselected even though the dialog still
            // closes.
            if (XMLcache.IsChecked == true)
                Result = ActionHandlerViewModel.CacheSheetSelection.Xml;
            else if (Sheetcache.IsChecked == true)
                Result = ActionHandlerViewModel.CacheSheetSelection.Sheet;
            Close();
        }

        private void Cancel(object sender, RoutedEventArgs e)
        {
            Close();
        }
    }
}
