using System;

namespace BelraFen
{
    /// <summary>
    /// The paths of a user's settings layers on the UserSettings service: the global defaults, the
    /// client's (serial's) defaults, the defaults of the user's group, the user's customizations,
    /// and the resolved paths that join several layers with ';' (each later layer wins).
    /// </summary>
    public class SettingsPath
    {
        public const string Global = "global";
        private const string LayerSeparator = ";";

        private readonly ICredentialDetails _credentials;
        private readonly string _groupName;

        public SettingsPath(ICredentialDetails credentials, string groupName)
        {
            if (credentials == null)
            {
                throw new ArgumentNullException(nameof(credentials));
            }
            _credentials = credentials;
            _groupName = groupName;
        }

        public string Client
        {
            get { return "client/" + _credentials.Serial; }
        }

        /// <summary>
        /// Null when the user belongs to no group.
        /// </summary>
        public string Group
        {
            get { return string.IsNullOrEmpty(_groupName) ? null : Client + "/group/" + _groupName; }
        }

        public string Customizations
        {
            get { return Client + "/user/" + _credentials.UserName; }
        }

        public string Defaults
        {
            get { return Group == null ? Join(Global, Client) : Join(Global, Client, Group); }
        }

        public string All
        {
            get { return Join(Defaults, Customizations); }
        }

        public static bool IsCompoundPath(string path)
        {
            return path != null && path.Contains(LayerSeparator);
        }

        private static string Join(params string[] layers)
        {
            return string.Join(LayerSeparator, layers);
        }
    }
}
