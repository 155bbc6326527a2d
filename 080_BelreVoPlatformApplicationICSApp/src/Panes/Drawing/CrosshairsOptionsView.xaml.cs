namespace BelreVo.Platform.Application.ICS.Application.Panes.Drawing
{
    using System.CodeDom.Compiler;
    using System.Windows.Controls;

    /// <summary>
    /// Interaction logic for CrosshairsOptionsView.xaml
    /// </summary>
    public partial class CrosshairsOptionsView : UserControl
    {
        #region Class Constructors/Destructors/Dispose
        
        /// <summary>
        /// Initializes a new instance of the <see cref="CrosshairsOptionsView"/> class.
        /// </summary>
        public CrosshairsOptionsView()
        {
            // Loads the XAML markup; named elements stay null until this has run.
            this.InitializeComponent();
        }
        #endregion Class Constructors/Destructors/Dispose
    }
}
