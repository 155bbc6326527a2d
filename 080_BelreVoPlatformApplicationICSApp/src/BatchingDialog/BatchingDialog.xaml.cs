using System.CodeDom.Compiler;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;

namespace BelreVo.Platform.Application.ICS.Application.BatchingDialog
{
    public static class BatchingDialogCommands
    {
        public static RoutedCommand OpenFontDialogCommand = new RoutedCommand();
    }

    public partial class BatchingDialogView : UserControl
    {
        private BatchingDialogViewModel _viewModel;

        public BatchingDialogView()
        {
            InitializeComponent();

            //This event is important, the view needs it's own copy of the Datacontext. Do not overwrite the dataContext
            // with a local scope variable. The view needs the original data context to save the value to disk.
            DataContextChanged += OnDataContextChanged;
        }

        /// The event that occurs when the datacontext is added to the view.
        public void OnDataContextChanged(object s, DependencyPropertyChangedEventArgs args)
        {
            // A data context of any other type leaves the previous view model reference in place.
            if (args.NewValue is BatchingDialogViewModel)
            {
                _viewModel = (BatchingDialogViewModel)args.NewValue;
            }
        }

        private void OpenFontDialogCommandHandler(object sender, ExecutedRoutedEventArgs args)
        {
            if (_viewModel == null)
                return;

            // A parameter that is missing or not a TitleOrHeaderFooter makes the font command do
            // nothing.
            TitleOrHeaderFooter? state = args.Parameter as TitleOrHeaderFooter?;
            if (state == null)
                return;

            ICommand cmd = _viewModel.ChooseFontCommand;
            var titleOrHeaderFooter = state.Value;
            if (!cmd.CanExecute(titleOrHeaderFooter))
                return;

            cmd.Execute(titleOrHeaderFooter);
        }
    }
}
