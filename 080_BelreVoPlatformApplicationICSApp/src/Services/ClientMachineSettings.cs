using System.ComponentModel.Composition;
using System.Drawing;

namespace BelreVo.Platform.Application.ICS.Application.Services
{
    /// <summary>
    /// NonShared gives each importer its own instance; the class keeps no state.
    /// </summary>
    [PartCreationPolicy(CreationPolicy.NonShared)]
    [Export(typeof(IClientMachineSettings))]
    class ClientMachineSettings : IClientMachineSettings
    {
        #region IClientMachineSettings Members

        /// <summary>
        /// Gets the dpi. At the moment querying for the right version of this if functionality is needed should be a fairly easy change
        /// Not sure what the performance of this is.
        /// http://support.microsoft.com/kb/94282
        /// http://stackoverflow.com/questions/3286175/how-do-i-get-monitor-display-dpi-in-wpf
        /// http://stackoverflow.com/questions/14161135/finding-out-the-dpi-of-a-monitor
        ///http://ideone.com/Ssbdj
        /// </summary>
        /// <returns>DPI.</returns>
        public float GetDpi()
        {
            // A zero window handle gives a Graphics for the whole screen, so this is the primary
            // display's horizontal DPI, not that of any window's monitor; the Graphics is disposed
            // after reading.
            using(Graphics g = Graphics.FromHwnd(System.IntPtr.Zero))
            {
                return g.DpiX;
            }
        }

        #endregion //IClientMachineSettings Members
    }
}
