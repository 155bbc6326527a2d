using BelreVo.Platform.Application.ICS.IO;

namespace BelreVo.Platform.Application.ICS.Model
{
    using System.Collections.Generic;
    using System.Diagnostics.Contracts;

    /// <summary>
    /// Contains various user-specific methods.
    /// </summary>
    public class User
    {
        /// <summary>
        /// Determines whether the user is permitted to live session super client mode.
        /// </summary>
        /// <param name="manager"><see cref="IStaticResourceManager"/> object for the user.</param>
        /// <returns><c>true</c> when permitted, <c>false</c> otherwise.</returns>
        public static bool GetSupportsSuperClient(IStaticResourceManager manager)
        {
            Contract.Requires(manager != null);
            bool value = manager.UserSupportsSuperClientAccess;

            return value;
        }

        /// <summary>
        /// Gets the online drawer directories in order of precedence (higher up is best)
        /// </summary>
        /// <param name="manager"><see cref="IStaticResourceManager"/> object for the user.</param>
        /// <returns>Enumerator containing the online drawer directories path such as "Client:", "Personal:" etc. in order of precedence</returns>
        public static IEnumerable<FilePathInfo> GetWritableOnlineDirectories(IStaticResourceManager manager)
        {
            // Super client comes first only when permitted, since callers get the paths in order
            // of precedence.
            if (GetSupportsSuperClient(manager))
            {
                FilePathInfo superClientPath;
                // The result of TryParseFilePathInfo is ignored, so a parse failure still yields
                // whatever value the out parameter holds.
                GuiPath.TryParseFilePathInfo("Super_client:", out superClientPath);
                yield return superClientPath;
            }

            FilePathInfo clientPath;
            GuiPath.TryParseFilePathInfo("Client:", out clientPath);
            // Client and Personal are always yielded, in this order, whatever the super client
            // permission.
            yield return clientPath;

            FilePathInfo personalPath;
            GuiPath.TryParseFilePathInfo("Personal:", out personalPath);
            yield return personalPath;
        }
    }
}
