namespace BelreVo.Platform.Application.ICS.Application.Dialogs.DrawingToolOptions
{
    using System.Diagnostics.CodeAnalysis;
    using System.Windows.Controls;

    /// <summary>
    /// Represents the UI responsible for rendering <see cref="FibonacciLabelOptionViewModel"/>.
    /// </summary>
    public partial class FibonacciLabelOptionView : UserControl
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="FibonacciLabelOptionView"/> class.
        /// </summary>
        public FibonacciLabelOptionView()
        {
            // Loads the markup that binds to FibonacciLabelOptionViewModel.
            InitializeComponent();
        }
    }
}
