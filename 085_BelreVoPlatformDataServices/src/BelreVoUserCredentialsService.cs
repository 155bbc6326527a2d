namespace BelreVo.Platform.DataServices
{
    /// <summary>
    /// Morphing Data User
    /// </summary>
    public class BelreVoUserCredentialsService
    {
        /// <summary>
        /// Gets the user information which may be morphing
        /// </summary>
        public BelreVoCredentials GetEffectiveCredentials()
        {
            string userName;
            string serial;
            bool morphed;

            // Each call creates a new interop object; null outputs become empty strings so the
            // credentials constructor never throws.
            var belreVoUserInfo = new BelreVo.Interop.BelreVoUserInfo.BelreVoUserInfoClass();            
            belreVoUserInfo.EffectiveUserInfo(out userName, out serial, out morphed);

            return new BelreVoCredentials(userName ?? string.Empty, serial ?? string.Empty, 
                morphed ? CredentialsType.Morphed : CredentialsType.Actual);
        }

        /// <summary>
        /// Gets the user information which is never morphing
        /// </summary>
        public BelreVoCredentials GetActualCredentials()
        {
            string userName;
            string serial;

            var belreVoUserInfo = new BelreVo.Interop.BelreVoUserInfo.BelreVoUserInfoClass();            
            belreVoUserInfo.ActualUserInfo(out userName, out serial);

            return new BelreVoCredentials(userName ?? string.Empty, serial ?? string.Empty, CredentialsType.Actual);
        }                
    }    
}
