/*
 * Declares the contracts around the settings context. These cover managing and syncing a Context,
 * reading and writing settings sections per layer, persisting locally, calling the settings
 * service, and supplying the clock and the user credentials. ITestableContextManager exposes the
 * private context for tests, and the Layer and SettingsLayer enums number the settings layers.
 */
using BelreVo.Utilities.Atlas;

#region
using System;
using System.Collections.Generic;
#endregion

namespace BelraFen
{
    public interface IContextManager
    {
        void Preload();
        bool HasContext { get; }
        void ResetFromServer();
        Context GetContext();
        void SetContext(Context context);
        event EventHandler<ContextChangedEventArgs> ContextChanged;
    }

    internal interface ITestableContextManager
    {
        Context GetPrivateContext();
        void SetPrivateContext(Context newContext);
    }

    public interface IUpdater
    {
        void SyncWithServerAsync();

        Context GetNewContext();
    }

    public enum Layer
    {
        /// <summary>
        /// Values are not in declaration order. GroupDefault is 5, and AllResolved, having no
        /// initializer, takes UserCustomization plus one, which is 4.
        /// </summary>
        BelreVoDefault = 0, ClientDefault = 1, GroupDefault = 5, ResolvedDefault = 2, UserCustomization = 3, AllResolved
    };

    public enum SettingsLayer
    {
        /// <summary>
        /// Reuses the Layer numbers, so a SettingsLayer casts to the Layer of the same name and
        /// back.
        /// </summary>
        ResolvedDefault = (int)Layer.ResolvedDefault,
        UserCustomization = (int)Layer.UserCustomization
    };

    public interface ISettingsStore
    {
        string GetTimestamp(SettingsLayer layerId, SettingsPath path);
        SettingsSection GetSection(SettingsLayer layerId, SettingsPath path, bool promptToLogIn = false);
        void PutSection(SettingsSection section, SettingsPath path);
        void ClearCache();
    }

    public interface ILocalStore
    {
        Context GetPersistedContext();
        void Persist();
    }

    public interface IServiceWrapper
    {
        Dictionary<string, string> GetRawSettings(string layerPath, bool promptToLogIn = false);
        void ReplaceSettingsSection(Dictionary<string, string> settingsAsDictionary, string layerPath);
    }

    public interface IDateTimeProvider
    {
        DateTime UtcNow { get; }
    }

    internal interface IUserInfoService
    {
        CredentialDetails GetUserCredentials(bool promptToLogIn);
    }

    public interface ICredentialDetails
    {
        string UserName { get; }
        string Serial { get; }
        bool IsInhouse { get; }
    }
}
