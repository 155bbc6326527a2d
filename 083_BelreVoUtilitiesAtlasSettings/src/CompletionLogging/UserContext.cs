namespace BelreVo.Utilities.Atlas.Settings.CompletionLogging
{
    using System;

    /// <summary>
    /// Gets information about the context of the current used, in terms of completion logging
    /// </summary>
    public class UserContext
    {
        /// <summary>
        /// Tells if the user name marks an inhouse user
        /// </summary>
        public bool? UserNameIsInhouse => _userNameIsInhouse.Value;
        /// <summary>
        /// Evaluated once per process and shared across instances. A failure is cached as null,
        /// which counts as not inhouse.
        /// </summary>
        private static Lazy<bool?> _userNameIsInhouse = new Lazy<bool?>(() =>
            {
                try
                {
                    return UserInformation.UserName.StartsWith("ALVATEC", StringComparison.OrdinalIgnoreCase);
                }
                catch (Exception ex)
                {
                    Log.Error("Error getting UserInformation", ex);
                    return null;
                }
            });

        public bool? IsInhouseFromValidity => _inhouseFromValidity.Value;
        /// <summary>
        /// Also cached once. A null result from an exception means inhouse here depends only on the
        /// user name check.
        /// </summary>
        private static Lazy<bool?> _inhouseFromValidity = new Lazy<bool?>(() =>
        {
            try
            {
                return AtlasProductValidity.IsInhouseUser;
            }
            catch (Exception ex)
            {
                Log.Error("Failed to get inhouse user from product validity", ex);
                return null;
            }
        });
    }
}
