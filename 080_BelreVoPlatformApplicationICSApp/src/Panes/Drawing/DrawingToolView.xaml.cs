namespace BelreVo.Platform.Application.ICS.Application.Panes.Drawing
{
    #region Using Statements

    using System.Windows.Controls;
    using System.Windows;
    using System.Diagnostics.CodeAnalysis;

    #endregion Using Statements

    /// <summary>
    /// View of <see cref="DrawingToolViewModel"/>.
    /// </summary>
    public partial class DrawingToolView : UserControl
    {
        #region Constructors

        /// <summary>
        /// Describes a <see cref="DrawingToolView"/> view.
        /// </summary>
        public DrawingToolView()
        {
            // Loads the XAML so the toggle and options buttons exist before use.
            InitializeComponent();
        }

        #endregion Constructors
    }
}
