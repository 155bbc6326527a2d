#region

using System.Collections.ObjectModel;
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Globalization;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Model.Drawings;
using BelreVo.Platform.Application.ICS.Model.ChartTypes;
using System.Collections.Concurrent;
using log4net;

#endregion

namespace BelreVo.Platform.Application.ICS.Model.SystemWidePreferences
{
    public interface ISystemWidePreferenceServices
    {
        /// <summary>
        /// The Collection of key value pairs for user settings in FIRST.
        /// Example key: OPTIONS-VIDU-TICKERWIDGET,   Value: PRIMARY
        /// </summary>
        Dictionary<string, string> UserSettings { get; }
    }

    public interface ISystemWidePreferences
    {
        /// <summary>
        /// user culture info, based on UserLanguage
        /// </summary>
        /// <value>The user culture info.</value>
        System.Globalization.CultureInfo UserCulture { get; }

        /// <summary>
        /// Gets user current language
        /// </summary>
        /// <value>The user language.</value>
        string UserLanguage { get; }

        /// <summary>
        /// Gets the string resource.
        /// </summary>
        /// <param name="resourceType">Type of the resource.</param>
        /// <param name="resourceKey">The resource key.</param>
        string GetStringBasedOnUserLanguage(Type resourceType, string resourceKey);
    }
}
