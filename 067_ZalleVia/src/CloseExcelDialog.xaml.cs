/*
 * Confirmation dialog that will not close on OK while an EXCEL process runs in the current
 * session. Instead it sets IsExcelStillOpen, which the XAML can bind to because the dialog is its
 * own DataContext. When no Excel process remains, OK stores true in DialogResult and closes, and
 * Cancel stores false and closes.
 */
using System;
using System.Windows;
using BelreVo.Platform.Presentation;
using BelreVo.Utilities.Atlas;

namespace ZalleVia
{
    public partial class CloseExcelDialog : ConfirmationDialogWindow
    {
        public static readonly DependencyProperty IsExcelStillOpenProperty = DependencyProperty.Register("IsExcelStillOpen", typeof(bool), typeof(CloseExcelDialog), new UIPropertyMetadata(false));

        public CloseExcelDialog()
        {
            InitializeComponent();
            DataContext = this;
        }

        public bool IsExcelStillOpen
        {
            get { return (bool)GetValue(IsExcelStillOpenProperty); }
            set { SetValue(IsExcelStillOpenProperty, value); }
        }
        
        private static bool IsExcelRunning()
        {
            return ProcessHelper.ProcessExistsInCurrentSession("EXCEL");
        }

        public Boolean? DialogResult { get; set; }

        private void OnOkayClicked(object sender, RoutedEventArgs e)
        {
            if (IsExcelRunning())
            {
                // The dialog stays open so the user can close Excel and press OK again; nothing
                // here resets the flag to false.
                IsExcelStillOpen = true;
            }
            else
            {
                DialogResult = true;
                Close();
            }
        }

        private void OnCancelClicked(object sender, RoutedEventArgs e)
        {
            DialogResult = false;
            Close();
        }
    }
}
