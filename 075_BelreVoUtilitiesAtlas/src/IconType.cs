/*
 * Lists the icon kinds a caller can choose. None comes first, so it is the value 0 that an unset
 * IconType field holds by default.
 */
using System.Drawing;
using System.Drawing.Printing;
using System.Security;
using System.Security.Cryptography;
using System.Security.Permissions;
using System.Timers;
using System.Windows.Forms;
using System.Windows.Threading;

namespace BelreVo.Utilities.Atlas
{
    /// <summary>
    /// Icon type enumeration
    /// </summary>
    public enum IconType
    {
        None,
        Information,
        Warning,
        Error,
        Question,
        Exclamation
    }
}
