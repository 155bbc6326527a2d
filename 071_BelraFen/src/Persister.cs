/*
 * Saves the current context's combined settings as a UTF-8 JSON file and reads them back.
 * GetPersistedContext loads the file and returns a Context only if its credentials match either
 * the local morph or FCR credentials or those cached by CredentialManager. Persist writes or
 * deletes the same file. The directory comes from the cache dir, the BelreVo dir or the temp dir,
 * and it and the file path are kept in static fields.
 */
namespace BelraFen {

    using BelreVo.Utilities.Atlas;
    using BelreVo.Interop.Environment;

    using System;
    using System.IO;

    using Encoding = System.Text.Encoding;

    class Persister : ILocalStore
    {
        const string DefaultBasePath = @"C:\ProgramData\BelreVo\User Data";
        const string LocalSettingsSubpath = "OfficeSettings";
        const string LocalSettingsFilename = "PersistedSettings.json";
        static readonly Encoding EncodingForLocalSettingsFile = Encoding.UTF8;

        static string _localSettingsPath;
        static string _localSettingsFile;

        public Context GetPersistedContext()
        {
            // Stays false when there is no local file, so that case also returns null.
            bool credentialMatch = false;

            CombinedSettingList local = SettingsFromLocal();

            if (local != null)
            {
                // Local credentials apply only when config allows them, none are held yet, and the
                // morph or FCR credentials match the persisted ones; the persisted credentials
                // then become the current ones.
                if (Config.AllowLocalCredentials && CredentialManager.GetCredentialsWithoutFetch() == null && MatchesLocalCredentials(local))
                {
                    LogLocalCreds("Using credentials from persisted settings: " + local.Credentials.UserInfo);
                    CredentialManager.SetCredentials(local.Credentials); //sets FDSAdmin credentials to local morph/fcr preferred
                    credentialMatch = true;
                }
                else
                {
                    var creds = CredentialManager.CachedCredentials(false);
                    LogLocalCreds("Requested credentials from server via FDSAdmin: " + creds?.UserInfo);
                    // No cached credentials counts as a match; otherwise the persisted settings
                    // must belong to the cached credentials.
                    credentialMatch = creds == null || local.MatchesCredentials(creds);
                }
            }

            if (!credentialMatch)
            {
                return null;
            }

            return new Context(local);
        }

        private void LogLocalCreds(string msg)
        {
            Log.Info("#LOCALCREDS " + msg);
        }

        /// <summary>
        /// Prefers the morph settings from EnvironmentManagerClass and falls back to the FCR file;
        /// returns false if neither exists, if they don't match, or if anything throws.
        /// </summary>
        private bool MatchesLocalCredentials(CombinedSettingList settings)
        {
            try
            {
                CredentialDetails prefersLocal = null;

                bool hasMorphSettings = new EnvironmentManagerClass().GetMorphSettings(out string morphEmailAddress, out string morphPassword);
                LogLocalCreds($"MORPH: {morphEmailAddress}/***/{hasMorphSettings}");
                if (hasMorphSettings)
                {
                    prefersLocal = new CredentialDetails(morphEmailAddress, morphPassword, true); //flag for others -ignore things like expiration
                }
                else
                {
                    FcrInfo fcr = FcrInfo.FromFcrFile();
                    LogLocalCreds($"FCR: {fcr?.UserName}/***");
                    if (fcr != null)
                    {
                        prefersLocal = new CredentialDetails(fcr.UserName, fcr.Serial, true);  //flag for others -ignore things like expiration
                    }
                }

                if (prefersLocal != null)
                {
                    var matches = settings.MatchesCredentials(prefersLocal);
                    LogLocalCreds($"isMatch:{matches} | settings: {settings.Credentials?.UserInfo} | local: {prefersLocal.UserInfo}");
                    return matches;
                }
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }

            return false;
        }

        /// <summary>
        /// Returns null, with the error logged, when the file is missing or cannot be read or
        /// parsed.
        /// </summary>
        private static CombinedSettingList SettingsFromLocal()
        {
            try
            {
                if (!File.Exists(LocalSettingsFile))
                {
                    return null;
                }

                string json = File.ReadAllText(LocalSettingsFile, EncodingForLocalSettingsFile);
                return CombinedSettingList.FromJson(json);
            }
            catch (Exception ex)
            {
                Log.Error("Error initializing setting list from local store", ex);
                return null;
            }
        }

        public void Persist()
        {
            try
            {
                CombinedSettingList settingsToSave = null;
                if (ContextManager.Current.HasContext)
                {
                    settingsToSave = ContextManager.Current.GetContext()?.Settings;
                }
                // With no context or no settings, the stored file is deleted rather than left
                // describing settings that are no longer current.
                if (settingsToSave == null)
                {
                    Log.Debug("Persist request made with no settings--deleting local store");
                    if (File.Exists(LocalSettingsFile))
                    {
                        File.Delete(LocalSettingsFile);
                    }
                    return;
                }

                Log.Debug("Persisting settings");
                // Creates the directory if needed before writing; IO errors reach the catch below
                // and are only logged.
                Directory.CreateDirectory(LocalSettingsPath);
                File.WriteAllText(LocalSettingsFile, settingsToSave.ToJson(true), EncodingForLocalSettingsFile);
            }
            catch (Exception ex)
            {
                Log.Error("Error persisting settings", ex);
            }
        }

        /// <summary>
        /// Tries the cache dir, then the BelreVo dir, then the temp dir, and caches the result. If
        /// resolving throws, the fixed default is returned but not cached, so the next call tries
        /// again.
        /// </summary>
        static string LocalSettingsPath
        {
            get
            {
                try
                {
                    if (_localSettingsPath == null)
                    {
                        string dir = FileLocations.CacheDir;

                        // An empty CacheDir falls back to BelreVoDir and then to the temp dir; one
                        // error message names each location that was missing.
                        if (String.IsNullOrEmpty(dir))
                        {
                            string message = "Unable to obtain BelreVo cache data location (CacheDir) from FDSSettingsDLL.  ";
                            dir = FileLocations.BelreVoDir;
                            if (String.IsNullOrEmpty(dir))
                            {
                                dir = Path.GetTempPath();
                                message = message + "Unable to obtain BelreVo user data location (BelreVoDir) from FDSSettingsDLL.  Using local temp file location: " + dir;
                            }
                            Log.Error(message);
                        }

                        _localSettingsPath = Path.Combine(dir, LocalSettingsSubpath);
                    }
                    return _localSettingsPath;
                }
                catch (Exception ex)
                {
                    Log.Error(ex);
                    return Path.Combine(DefaultBasePath, LocalSettingsSubpath);
                }
            }
        }

        static string LocalSettingsFile
        {
            // Keeps the first path built, including the fixed default if LocalSettingsPath threw
            // on that call, so the file location stays fixed for the rest of the process.
            get { return _localSettingsFile ?? (_localSettingsFile = Path.Combine(LocalSettingsPath, LocalSettingsFilename)); }
        }
    }
}
