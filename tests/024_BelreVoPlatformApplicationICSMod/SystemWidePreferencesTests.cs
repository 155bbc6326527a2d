using System;
using System.ComponentModel.Composition;
using System.ComponentModel.Composition.Hosting;
using System.Text;
using BelreVo.Interop.BelreVoUserInfo;
using BelreVo.Interop.DataService;
using BelreVo.Platform.Application.ICS.Model.Resources;
using BelreVo.Platform.Application.ICS.Model.SystemWidePreferences;
using Xunit;

namespace BelreVo.Platform.Application.ICS.Model.Tests
{
    /// <summary>
    /// System-wide preferences: the user's interface language is saved in the user settings
    /// service (section GUI_GLOBAL_PREFERENCES_V1_01; stand-in: layers under
    /// stubs/data/DataService/UserSettings, global then client then user) and read back by the
    /// chart model as the user's language and culture, which pick the texts of its resources.
    /// </summary>
    [Collection("Sign-in")]
    public class SystemWidePreferencesTests : IDisposable
    {
        private const string Section = "GUI_GLOBAL_PREFERENCES_V1_01";

        public void Dispose()
        {
            StandInSignIn.SignOut();
        }

        private static void Save(string layer, string language)
        {
            var executor = new ExecutorClass();
            var request = executor.CreateRequest("UserSettings", "v2/sections/" + Section);
            request.HttpMethod = HttpMethod_t.HttpMethod_PUT;
            request.SetParameter(ParameterType_t.ParameterType_PATH_PARAM, "path", layer);
            request.Data = Encoding.UTF8.GetBytes("{\"settings\":{\"UI_LANGUAGE\":\"" + language + "\"}}");
            Assert.Equal(200u, executor.Execute(request).StatusCode);
        }

        /// <summary>The preferences as the model composes them, reading the service afresh.</summary>
        private static ISystemWidePreferences Preferences()
        {
            var container = new CompositionContainer();
            container.ComposeExportedValue<ISystemWidePreferenceServices>(new SystemWidePreferenceServices());
            var preferences = new SystemWidePreferences.SystemWidePreferences();
            container.SatisfyImportsOnce(preferences);
            return preferences;
        }

        [Fact]
        public void SavedLanguageIsReadBackAsTheUsersCulture()
        {
            StandInSignIn.SignIn("swp-user1", "123456");
            Save("client/123456/user/swp-user1", "ZH_S");

            var preferences = Preferences();
            // The service's own locale codes are turned into standard culture names.
            Assert.Equal("zh", preferences.UserLanguage);
            Assert.Equal("zh", preferences.UserCulture.Name);
        }

        [Fact]
        public void UsersOwnSettingWinsOverTheirClientsAndTheGlobalOne()
        {
            StandInSignIn.SignIn("swp-user2", "777777");
            // Only the global layer: its language.
            Assert.Equal("en-US", Preferences().UserLanguage);

            Save("client/777777", "jp");
            Assert.Equal("ja", Preferences().UserLanguage);

            Save("client/777777/user/swp-user2", "ZH_T");
            Assert.Equal("zh-TW", Preferences().UserLanguage);
        }

        [Fact]
        public void WithoutTheServiceTheLanguageIsEnglish()
        {
            // Signed out, the service refuses the request: the default locale is used.
            var preferences = Preferences();
            Assert.Equal("en-US", preferences.UserLanguage);
            Assert.Equal("en-US", preferences.UserCulture.Name);
        }

        [Fact]
        public void TextsComeFromTheModelsResourcesOrAreTheirKeys()
        {
            var preferences = Preferences();
            Assert.Equal("Chart Frequency", preferences.GetStringBasedOnUserLanguage(typeof(ModelStrings), "ChartFrequency"));
            Assert.Equal("NoSuchText", preferences.GetStringBasedOnUserLanguage(typeof(ModelStrings), "NoSuchText"));
            Assert.Equal("The current template is of version {0} while the latest version is of version {1}",
                ModelStrings.TemplateVersionWarningMessageDetails);
        }
    }
}
