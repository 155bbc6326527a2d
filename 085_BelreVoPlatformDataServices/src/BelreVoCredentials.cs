using System;

namespace BelreVo.Platform.DataServices
{
    /// <summary>
    /// Encapsulates the user information including compatibility with FA Morphing.
    /// </summary>
    public class BelreVoCredentials
    {
        private readonly string _userName;
        private readonly string _serial;
        private readonly CredentialsType _credentialsType;

        /// <summary>
        /// Encapsulates the user information including compatibility with FA Morphing.
        /// </summary>
        /// <param name="userName">The Effective User Name</param>
        /// <param name="serial">The Effective User Serial</param>
        /// <param name="credentialsType">Whether the user is ACTUAL or EFFECTIVE and why</param>
        internal BelreVoCredentials(string userName, string serial, CredentialsType credentialsType)
        {
            if (userName == null)
                throw new ArgumentNullException(nameof(userName));
            if (serial == null)
                throw new ArgumentNullException(nameof(serial));
            
            _userName = userName;
            _serial = serial;
            _credentialsType = credentialsType;
        }

        /// <summary>
        /// The Effective User Name
        /// </summary>
        public string UserName => _userName;

        /// <summary>
        /// The Effective User Serial
        /// </summary>
        public string Serial => _serial;

        /// <summary>
        /// Whether the user is ACTUAL or EFFECTIVE and why
        /// </summary>
        public CredentialsType CredentialsType => _credentialsType;
    }

    /// <summary>
    /// Morphed means the effective user differs from the signed-in user; GetActualCredentials
    /// always reports Actual.
    /// </summary>
    public enum CredentialsType
    {
        Actual,
        Morphed
    }
}
