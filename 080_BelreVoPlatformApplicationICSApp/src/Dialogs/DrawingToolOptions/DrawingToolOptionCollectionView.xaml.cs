namespace BelreVo.Platform.Application.ICS.Application.Dialogs.DrawingToolOptions
{
    /// <summary>
    /// Interaction logic for DrawingToolOptionCollectionView.xaml
    /// </summary>
    public partial class DrawingToolOptionCollectionView
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="DrawingToolOptionCollectionView"/> class.
        /// </summary>
        public DrawingToolOptionCollectionView()
        {
            // InitializeComponent loads the XAML and must run before the control is used.
            InitializeComponent();
        }
    }
}
