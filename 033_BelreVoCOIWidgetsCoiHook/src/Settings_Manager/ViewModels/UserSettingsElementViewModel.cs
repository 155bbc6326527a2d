/*
 * Base for settings kept in the UserSettings data service. A value is read by fetching its whole
 * section with a GET and keeping the parsed name/value pairs in a static per-section cache, and
 * written with a PUT of the body a subclass builds through getRequestBody. Once a section is
 * cached, other elements of the same type argument read it from memory without another request. A
 * failed load disables the element and swaps in an error tooltip; a failed save is logged and
 * reported as false.
 */
using System;
using System.Collections.Generic;
using System.Text;
using BelreVo.COIWidgets.CoiHook.Properties;
using BelreVo.Interop.DataService;
using BelreVo.Utilities.Office;
using BelreVo.Utilities.Office.Excel;
using Newtonsoft.Json.Linq;

namespace BelreVo.COIWidgets.CoiHook.Settings_Manager.ViewModels
{
    public abstract class UserSettingsElementViewModel<T> : SettingElementViewModel<T>
    {
        #region Members

        /// <summary>
        /// Because the class is generic, each closed type, such as the bool and string variants,
        /// has its own copy of this dictionary, so elements with different T do not share cached
        /// sections.
        /// </summary>
        private static Dictionary<string, Dictionary<string, string>> _userSettingsCache =
            new Dictionary<string, Dictionary<string, string>>();

        private readonly string _section;

        #endregion

        #region Constructors

        protected UserSettingsElementViewModel(string content, string section, string settingName, T defaultValue, SettingEvents events, string toolTip = null, bool isSettingEnabled = true)
            : base(content, settingName, defaultValue, events, toolTip, isSettingEnabled)
        {
            _section = section;
        }

        #endregion

        #region Other Methods

        /// <summary>
        /// Returns true only on a successful response. A failed status becomes a
        /// UserSettingsException so the catch below logs it with the status code, status text and
        /// body, and then returns false.
        /// </summary>
        protected override bool persistSettingImpl()
        {
            try
            {
                ExecutorClass exec = new ExecutorClass();

                IRequest request = exec.CreateRequest("UserSettings", "settings");
                request.HttpMethod = HttpMethod_t.HM_PUT;
                request.SetParameter(ParameterType_t.PT_QUERYSTRING, "section", _section);

                string json = getRequestBody();
                // The body is encoded as ASCII, so any non-ASCII character in the JSON is sent as
                // '?'.
                byte[] dataBytes = Encoding.ASCII.GetBytes(json);
                request.Data = dataBytes;

                IResponse resp = exec.Execute(request);
                if (resp.RequestSucceeded())
                {
                    return true;
                }
                
                throw new UserSettingsException(String.Format("Failed response: {0} {1} {2}", resp.StatusCode,
                    resp.StatusText, resp.DataAsString));
            }
            catch (Exception ex)
            {
                OfficeLogger.Error("Unable to persist setting to User Setting", ex);
                return false;
            }
        }

        /// <summary>
        /// Returns true with the raw string when the section holds SettingName, and false when the
        /// section loaded but lacks that name. When the load itself fails it returns false with
        /// rawValue null and also disables the element.
        /// </summary>
        protected bool TryInitializeSetting(out string rawValue)
        {
            Dictionary<string, string> settings;

            // A cache hit skips the request entirely. Sections are added only after a successful
            // load, so a section that failed is fetched again by the next element that asks for
            // it.
            if (_userSettingsCache.ContainsKey(_section))
            {
                settings = _userSettingsCache[_section];
            }
            else
            {
                try
                {
                    ExecutorClass exec = new ExecutorClass();

                    IRequest request = exec.CreateRequest("UserSettings", "settings");
                    request.HttpMethod = HttpMethod_t.HM_GET;
                    request.SetParameter(ParameterType_t.PT_QUERYSTRING, "section", _section);

                    IResponse resp = exec.Execute(request);
                    if (resp.RequestSucceeded())
                    {
                        settings = new Dictionary<string, string>();

                        foreach (KeyValuePair<string, JToken> jProperty in JObject.Parse(resp.DataAsString))
                        {
                            try
                            {
                                // Each top-level property must convert to a string; one that
                                // cannot is logged and skipped while the rest of the section still
                                // loads.
                                settings.Add(jProperty.Key, jProperty.Value.Value<string>());
                            }
                            catch (Exception ex)
                            {
                                OfficeLogger.Warn("Unable to initialize User Setting (" + jProperty.Key + "): ", ex);
                            }
                        }

                        _userSettingsCache.Add(_section, settings);
                    }
                    else
                    {
                        throw new UserSettingsException(String.Format("Failed response: {0} {1} {2}", resp.StatusCode,
                            resp.StatusText, resp.DataAsString));
                    }
                }
                catch (Exception ex)
                {
                    // Disabling the element and setting the error tooltip is how the view is told
                    // this setting could not be loaded.
                    IsSettingEnabled = false;
                    ToolTip = Resources.SettingsManagerDialog_ErrorLoadingSettingToolTip;
                    rawValue = null;

                    OfficeLogger.Error("Unable to initialize User Setting", ex);
                    return false;
                }
            }

            return settings.TryGetValue(SettingName, out rawValue);
        }

        protected override void OnDispose()
        {
            base.OnDispose();
            // Clears every cached section for this type argument, so the next read by any such
            // element fetches from the service again.
            _userSettingsCache.Clear();
        }
        #endregion

        #region Virtual Methods

        /// <summary>
        /// Subclasses supply the JSON that persistSettingImpl sends as the PUT body for this
        /// element's section.
        /// </summary>
        protected abstract string getRequestBody();
        #endregion
    }

    /// <summary>
    /// Raised for non-success responses so that they go through the same logging catch as transport
    /// errors.
    /// </summary>
    public class UserSettingsException : Exception
    {
        public UserSettingsException(string message) : base(message)
        {
        }
    }
}
