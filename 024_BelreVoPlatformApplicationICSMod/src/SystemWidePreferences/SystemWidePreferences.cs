using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Composition;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Interop.DataService;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.ComponentModel.Composition;
using System.ComponentModel.Composition.Hosting;
using System.Diagnostics.Contracts;
using System.Globalization;
using System.Resources;

namespace BelreVo.Platform.Application.ICS.Model.SystemWidePreferences
{
  /// <summary>
  /// A set of extensions to return description of any Enum type
  /// </summary>
  public static class SwpEnumExtensions
  {
    private static ISystemWidePreferences _systemWidePreferences = null;
    private static ISystemWidePreferences _SystemWidePreferences
    {
      get
      {
        // Built lazily on first use from a private container over this assembly, independent of
        // any other composition; the check is not locked, so concurrent first calls may each build
        // one.
        if (_systemWidePreferences == null)
        {
          //MEF gets initialized in Model and Language Preference in ICS
          CompositionContainer container = new CompositionContainer(
            new OptimizedAssemblyCatalog(typeof(SystemWidePreferences).Assembly));
          _systemWidePreferences = container.GetExportedValue<ISystemWidePreferences>();
        }
        return _systemWidePreferences;
      }
    }
    /// <summary>
    /// An enhanced version of Enums getDescription in General,
    /// which takes DisplayDescription{aka Description attribute} attribute
    /// from resource file vs Enum hardcoded value 
    /// </summary>
    /// <param name="e">enum type whose description is represented with DisplyDescriptionAttribute or descriptionattribute</param>
    /// <param name="description">description is string</param>
    public static bool TryGetDisplayDescription(this Enum e, out string description)
    {
      //we handle only those enum which has Description attribute, normally we expect or all 
      //enums handled by displayDescription
      IList<Attribute> descriptionAttributes = e.GetAttributes(typeof(DisplayDescriptionAttribute));
      description = null;
      // Only the first DisplayDescription attribute is used; enums without one report failure, and
      // the caller falls back to the plain description.
      if (descriptionAttributes != null && descriptionAttributes.Count > 0)
      {
        string resourceKey = ((DisplayDescriptionAttribute)descriptionAttributes[0]).Description;
        Type resourceType = ((DisplayDescriptionAttribute)descriptionAttributes[0])
          .ResourceType;
        // The lookup returns the resource key itself when no translation exists, so once an
        // attribute is found the result is never null and this always returns true.
        description = _SystemWidePreferences.GetStringBasedOnUserLanguage(resourceType, resourceKey);
      }
      return description != null;
    }

    /// <summary>
    /// An extended version of Enum.getDescriptoon. Gets description based on users langauge
    /// Acts like Enum.GetDescription if no enum matches to resource file
    /// This can be rolled back to extentenion of enum.getdescription
    /// </summary>
    /// <param name="e">Enum type</param>
    /// <returns>Updated description</returns>
    public static string GetDisplayDescription(this Enum e)
    {
      string description;
      if (!e.TryGetDisplayDescription(out description))
      {
        //try getting the native Description attribute, which is english description hardcoded
        //This returns english anyway, so can be used to call web service;
        //before calling webservice
        description = e.GetDescription();
        // An empty plain description counts as no description at all and throws, so callers never
        // get an empty string back.
        if (description == string.Empty)
        {
          throw new InvalidOperationException("Cannot get DisplayDescriptionAttribute for Enum");
        }
      }
      return description;
    }
  }
  /// <summary>
  /// Provides Accessor to system wide preferences;
  /// </summary>
  [Export(typeof(ISystemWidePreferences))]
  [OnlineService]
  public class SystemWidePreferences : ISystemWidePreferences
  {
    /// <summary>
    /// Dictionary cache to store the resource types and their corresponding resource managers
    /// </summary>
    private Dictionary<Type, ResourceManager> resourceManagerCache = new Dictionary<Type, ResourceManager>();
    /// <summary>
    /// Provides access to getting system preferences services.
    /// </summary>
    [Import]
    private ISystemWidePreferenceServices _systemWidePreferenceServices { get; set; }
    public const string UiLanguageKey = "UI_LANGUAGE";
    private Dictionary<string, string> _userSettingsDictionary;
    /// <summary>
    /// A dictionary of user setting keys mapped to values coming from 3P. 
    /// (UI_LANGUAGE, EN-US)
    /// </summary>
    private Dictionary<string, string> UserSettingsDictionary
    {
      get
      {
        if (_userSettingsDictionary == null)
        {
          // Fetched once and kept for the object's lifetime; later changes to the service's
          // settings are not seen here.
          _userSettingsDictionary = _systemWidePreferenceServices.UserSettings;
        }
        return _userSettingsDictionary;
      }
    }

    /// <summary>
    /// Used both when no UI_LANGUAGE setting exists and when the resulting name is not a known
    /// culture.
    /// </summary>
    private string DefaultLocale = "en-US";
    /// <summary>
    /// Keys are matched ignoring case, so "JP" and "zh_s" map too; anything not listed passes
    /// through unchanged.
    /// </summary>
    private readonly Dictionary<string, string> _localeConversionTable =
      new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase) { 
        { "jp", "ja" }, { "ZH_S", "zh" }, { "ZH_T", "zh-TW" } };

    private string _language = string.Empty;

    /// <summary>
    /// Exposes the current user language setting.
    /// When Resource Files (.RESX) are created to support other languages, the value returned from
    /// this property can be used to load a Resource for language-specific content.
    /// </summary>
    public string UserLanguage
    {
      get
      {
        // An empty string marks "not yet computed", so the service is read at most once once a
        // non-empty language is stored.
        if (_language != string.Empty)
        {
          return _language;
        }

        // For example a stored "ZH_S" becomes "zh", and a missing entry gives "en-US".
        _language = UserSettingsDictionary.ContainsKey(UiLanguageKey) ?
            UserSettingsDictionary[UiLanguageKey] : DefaultLocale;
        _language = GetStandardLocaleFromSWPLocale(_language);

        return _language;
      }
    }

    /// <summary>
    /// Gets the translated string from the specified resource file based on the current locale (user's setting)
    /// </summary>
    /// <param name="resourceType">resource type</param>
    /// <param name="resourceKey">resource key used to lookup translated string for resource file</param>
    /// <returns>Translated string</returns>
    /// <remarks>If no translated string is found then this method will return the resource key</remarks>
    public string GetStringBasedOnUserLanguage(Type resourceType, string resourceKey)
    {
      System.Diagnostics.Contracts.Contract.Requires(resourceType != null);
      System.Diagnostics.Contracts.Contract.Requires(resourceKey != null);
      // One ResourceManager per resource type is created and reused; the dictionary is not locked,
      // so concurrent first calls may race.
      if (!resourceManagerCache.ContainsKey(resourceType))
      {
        resourceManagerCache[resourceType] = new ResourceManager(resourceType);
      }
      // GetString first uses UserCulture, then falls back to the current UI culture of the
      // thread when no string is found.
      string translated = resourceManagerCache[resourceType].GetString(resourceKey, UserCulture);
      if (translated == null)
      {
        translated = resourceManagerCache[resourceType].GetString(resourceKey);
      }
      // A missing translation yields the key itself, so callers always get a non-null string.
      return translated ?? resourceKey;
    }

    /// <summary>
    /// The system wide preferences has different format for some locales (ZH_S compared with standard zh-CN, zh-TW compared with ZH_T, ja compared with jp)
    /// </summary>
    /// <param name="systemWidePreferenceLocale">Locale returned from the Third Pipe system wide preferences</param>
    /// <returns>Returns standardized locales for the correct culture to be applied</returns>
    private string GetStandardLocaleFromSWPLocale(string systemWidePreferenceLocale)
    {
      if (_localeConversionTable.ContainsKey(systemWidePreferenceLocale))
      {
        return _localeConversionTable[systemWidePreferenceLocale];
      }
      return systemWidePreferenceLocale;
    }

    private CultureInfo _userCulture;
    /// <summary>
    /// Exposes the current user culture setting based on system wide preferences.
    /// </summary>
    public CultureInfo UserCulture
    {
      get
      {
        if (_userCulture == null)
        {
          try
          {
            // An unrecognised name from the settings (for example an unmapped code) falls back to
            // en-US instead of failing.
            _userCulture = new CultureInfo(this.UserLanguage);
          }
          catch (CultureNotFoundException)
          {
            _userCulture = new CultureInfo(DefaultLocale);
          }
        }
        return _userCulture;
      }
    }

  }

  /// <summary>
  /// Provides data retrieved from the system wide preferences service.
  /// </summary>
  public class SystemWidePreferenceServices : ISystemWidePreferenceServices
  {
    private const string GlobalSettings = "GUI_GLOBAL_PREFERENCES_V1_01";
    private const string requestFailedLogMessage =
        "TORVOZO Third Pipe Request Failed: SystemWidePreferences Code: {0} StatusText: {1} Request-key: {2}";
    private const string deserialzeFailedLogMessage =
        "Deserializing Third Pipe Request failed with mesasge: {0}";
    private const string dataDirectHeaderKey = "X-DataDirect-Request-Key";
    /// <summary>
    /// A dictionary of user setting keys mapped to values coming from 3P. 
    /// (UI_LANGUAGE, EN-US)
    /// </summary>
    public Dictionary<string, string> _userSettings;

    public Dictionary<string, string> UserSettings
    {
      get
      {
        if (_userSettings == null)
        {
          // This empty case-insensitive dictionary is replaced right away by the fetched one,
          // which is built with the default, case-sensitive comparer.
          _userSettings = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

          // Cached once even when the request failed and returned an empty dictionary, so a failed
          // fetch is not retried.
          _userSettings = this.GetUserSystemWidePreferences();
        }
        return _userSettings;
      }
    }

    /// <summary>
    /// Gets singleton instance of the system wide preferences service
    /// </summary>
    [OnlineService, Export]
    public static ISystemWidePreferenceServices Instance
    {
      get
      {
        return _instance.Value;
      }
    }
    /// <summary>
    /// Lazy with the default constructor is thread-safe, so only one shared instance is ever
    /// created.
    /// </summary>
    private static Lazy<SystemWidePreferenceServices> _instance = new Lazy<SystemWidePreferenceServices>();

    /// <summary>
    /// Makes a call to the GUI_GLOBAL_PREFERENCES_V1_01 service to retrieve system preferences
    /// </summary>
    /// <returns>User settings mapped by key</returns>
    private Dictionary<string, string> GetUserSystemWidePreferences()
    {
      // To get the options that currently being used,
      // We are calling the TORVOZO (ThirdPipe) service to interop with the
      // BelreVoWorstation application that is running off the application folder.
      // We are retrieving the TORVOZO (ThirdPipe) object to support the
      // 3P service protocol that usually exposed through http.
      Dictionary<string, string> userSettings = new Dictionary<string,string>();
      IResponse response = FetcherWrapper.ThirdPipeWrapper.GetUserSettingsForSection(GlobalSettings);
      // Every failure path, both a failed request and bad JSON, returns an empty dictionary
      // instead of throwing; callers then use the default locale.
      if (response.RequestSucceeded())
      {
        try
        {
          SystemWidePreferenceSettingsResponseData data =
            JsonConvert.DeserializeObject<SystemWidePreferenceSettingsResponseData>(response.DataAsString);
          // A JSON null deserializes to a null data object, so this line would throw and be caught
          // and logged as a deserialization failure.
          if (data.UiLangauge != null)
          {
            userSettings[SystemWidePreferences.UiLanguageKey] = data.UiLangauge;
          }
        }
        catch (Exception ex)
        {
          AtlasLogger.Warn(string.Format(
                                deserialzeFailedLogMessage,
                                ex.Message));
        }
        return userSettings;
      }
      else
      {
        // The request-key header is logged so a failed request can be matched to its entry on the
        // service side.
        AtlasLogger.Warn(string.Format(
                                requestFailedLogMessage,
                                response.StatusCode,
                                response.StatusText,
                                response.GetHeaderValue(SystemWidePreferenceServices.dataDirectHeaderKey)));
        return userSettings;
      }
    }

    /// <summary>
    /// Used for deserializing data from the TORVOZO (third pipe) service call
    /// </summary>
    [Serializable, JsonObject(MemberSerialization.OptIn)]
    private class SystemWidePreferenceSettingsResponseData
    {
      /// <summary>
      /// User's current language setting (Ex: en-US, jp, ZH_S, ZH_T)
      /// </summary>
      [JsonProperty("UI_LANGUAGE")]
      public string UiLangauge { get; set; }
    }

  }
}
