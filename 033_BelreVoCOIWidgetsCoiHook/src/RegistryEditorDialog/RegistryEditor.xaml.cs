/*
 * Code-behind for the registry editor dialog. It holds a refresh handler that signals the shared
 * settings events and then reports success, and the sizing hook the dialog host calls.
 */
using System.Windows;
using BelreVo.Platform.Dialogs;
using BelreVo.Platform.Dialogs.Controls;

namespace BelreVo.COIWidgets.CoiHook.RegistryEditorDialog
{
    /// <summary>Interaction logic for RegistryEditor.xaml</summary>
    [RegisterDialog(nameof(RegistryEditor), Description = "Registry Editor")]
    public partial class RegistryEditor : IResizeableDialog
    {
        public RegistryEditor()
        {
            InitializeComponent();
        }

        private void CellsRefreshHandler(object sender, RoutedEventArgs e)
        {
            // Raises refresh on the static events object that every registry element was given.
            // This happens before the success message replaces this dialog's content.
            RegistryEditorViewModel.DialogEvents.OnRefreshCells();

            var messageDialog = new MessageDialog
            {
                Title = "Success",
                Message = "Cells refreshed successfully.",
                OkButtonText = "Ok"
            };
            messageDialog.Result += (o, dialogResult) => Dialog.DialogResult = true;

            Dialog.ViewModel = messageDialog;
        }

        /// <summary>
        /// The minimum and starting size are both 1080 by 730, so sizing to content starts from
        /// that size.
        /// </summary>
        void IResizeableDialog.SizeToContent()
        {
            Dialog.MinWidth = 1080;
            Dialog.MinHeight = 730;
            Dialog.Width = 1080;
            Dialog.Height = 730;
            Dialog.MaximizeButtonState = Buttonstate.Show;
            Dialog.SizeToContent = SizeToContent.WidthAndHeight;
        }
    }
}
