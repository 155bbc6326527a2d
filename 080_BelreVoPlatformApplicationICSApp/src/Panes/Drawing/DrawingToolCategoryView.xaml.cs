namespace BelreVo.Platform.Application.ICS.Application.Panes.Drawing
{
    #region Using Statements

    using System.Windows.Controls;

    #endregion Using Statements

    /// <summary>
    /// View of <see cref="DrawingToolCategoryViewModel"/>.
    /// </summary>
    public partial class DrawingToolCategoryView : UserControl
    {
        #region Constructors

        /// <summary>
        /// Describes a <see cref="DrawingToolCategoryView"/> view.
        /// </summary>
        public DrawingToolCategoryView()
        {
            // Loads the XAML; must run before any named element is used.
            InitializeComponent();
        }

        #endregion Constructors
    }
}
