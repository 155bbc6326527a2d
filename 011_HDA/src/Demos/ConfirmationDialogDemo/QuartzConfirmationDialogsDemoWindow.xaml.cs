using System.Windows.Input;
using BelreVo.Platform.Presentation;

namespace HDA.Demos.ConfirmationDialogDemo
{
    /// <summary>
    /// The confirmation dialog in the Quartz theme; either button closes it with its answer.
    /// </summary>
    public partial class QuartzConfirmationDialogsDemoWindow : ConfirmationDialogWindow
    {
        public QuartzConfirmationDialogsDemoWindow()
        {
            InitializeComponent();
            CommandBindings.Add(new CommandBinding(OkayCommand, (s, e) => DialogResult = true));
            CommandBindings.Add(new CommandBinding(CancelCommand, (s, e) => DialogResult = false));
        }
    }
}
