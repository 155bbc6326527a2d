using System.Windows.Forms;

namespace BelraFen
{
    /// <summary>
    /// The window the settings server shows instead of running hidden when the Diagnostic value
    /// ShouldShowUI is true; closing it ends the server's message loop.
    /// </summary>
    public class ServerTempUI : Form
    {
        public ServerTempUI()
        {
            Text = "BelraFen settings server";
            Width = 320;
            Height = 120;
            Controls.Add(new Label { Text = "The settings server is running. Close this window to stop it.", Dock = DockStyle.Fill });
        }
    }
}
