using System.Windows.Controls;

namespace BelreVo.Platform.Application.ICS.Application.Panes.Drawing
{
    using BelreVo.Platform.Application.ICS.Application.Infrastructure;

    /// <summary>
    /// A view for the drawing toolbox pane.
    /// </summary>
    [ViewFor(typeof(DrawingToolboxViewModel))]
    public partial class DrawingToolboxView : UserControl {
        #region Class Constructors/Destructors/Dispose
        /// <summary>
        /// Initializes an instance of this class.
        /// </summary>
        /// <remarks>
        /// This constructor exists soley for use by the XAML serializer.
        /// </remarks>
        public DrawingToolboxView() {
            // Loads the XAML markup; it must run before any named elements are used.
            this.InitializeComponent();
        }
        #endregion Class Construtors/Destructors/Dispose
    }
}
