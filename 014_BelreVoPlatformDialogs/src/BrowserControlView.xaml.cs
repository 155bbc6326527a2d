namespace BelreVo.Platform.Dialogs
{
    /// <summary>
    /// The dialog's browser, inside the border that the page may resize it by.
    /// </summary>
    internal partial class BrowserControlView
    {
        public BrowserControlView()
        {
            this.InitializeComponent();
        }
    }
}
