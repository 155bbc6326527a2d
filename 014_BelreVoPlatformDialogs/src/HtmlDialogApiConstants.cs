/*
 * Collects the string names shared with the JavaScript side of the dialog promise API: namespace
 * prefixes, version strings, property and function names, and a table mapping API names to the
 * version that introduced them. These strings must match the script side exactly, because the
 * table uses the dictionary's default case-sensitive comparer. The table is filled in the static
 * initializer, so a duplicate key would throw when the class is first used.
 */
using System.Collections.Generic;

namespace BelreVo.Platform.Dialogs
{
    /// <summary>
    /// Being internal and static, these constants are reachable only from inside this assembly.
    /// </summary>
    internal static class HtmlDialogApiConstants
    {
        // the namespace for dialog promise javascript commands.
        public const string PromiseNamespace    = "FDS.promise.controller.dialog";

        #region Customized API name space.
        // Customized JavaScript API lives in "FDS.promise.controller.dialog.X" where X is the name of customized API.
        // With this name space, it can make a difference between customized APIs from platform-pre-defined reserved APIs.
        public const string CustomizedNamespace = "FDS.promise.controller.dialog.customized";
        #endregion

        // the currently supported versions of javascript commands. These are not public.
        public const string Atlas_2013_6 = "2013.6";
        /// <summary>
        /// The version constants exist so table entries refer to a named version rather than
        /// repeating the string.
        /// </summary>
        public const string Atlas_2013_8 = "2013.8";
        public const string Atlas_2013_10  = "2013.10";
        /// <summary>
        /// Holds the same string as Atlas_2013_10, the latest version used by any table entry.
        /// </summary>
        public const string CurrentAtlasVersion = "2013.10";

        /// <summary>
        /// Both version-query names map to the earliest version in the table.
        /// </summary>
        public const string ApiVersion = "ApiVersion";
        public const string GetMemberApiVersionFunction = "getMemberApiVersion";
        public const string ArgumentsProperty = "Arguments";
        /// <summary>
        /// The singular Argument and DialogResult names map to a later version than the plural
        /// forms.
        /// </summary>
        public const string ArgumentProperty  = "Argument";
        public const string DialogResultsProperty = "DialogResults";
        public const string DialogResultProperty  = "DialogResult";
        public const string ThemeNameProperty  = "ThemeName";
        public const string ThemeColorProperty = "ThemeColor";

        public const string InterceptCloseEvent       = "interceptClose";
        public const string CancelCloseFunction       = "cancelClose";
        public const string CloseFunction             = "close";
        public const string SetResizeBorderThickness  = "setResizeBorderThickness";
        public const string SetThemeFunction          = "setTheme";
        public const string SetMinWidthFunction       = "setMinWidth";
        public const string SetMinHeightFunction      = "setMinHeight";
        public const string SetMaxWidthFunction       = "setMaxWidth";
        public const string SetMaxHeightFunction      = "setMaxHeight";
        public const string SetWidthFunction          = "setWidth";
        public const string SetHeightFunction         = "setHeight";
        public const string SetResizableFunction      = "setResizable";
        /// <summary>
        /// This is the only table entry mapped to Atlas_2013_8.
        /// </summary>
        public const string getStatusCode             = "getStatusCode";

        // 2014.3
        public const string Show                       = "show";
        public const string Hide                       = "hide";
        /// <summary>
        /// The position names are capitalized while show and hide are lowercase, and lookups by
        /// these strings are case-sensitive.
        /// </summary>
        public const string MoveDialogByFunction       = "MoveDialogBy";
        public const string SetDialogPositionFunction  = "SetDialogPosition";
        public const string GetDialogPositionFunction  = "GetDialogPosition";

        // Table that maps the dialog promise API name to the Atlas version where it was introduced
        public static readonly Dictionary<string, string> APIIntroductionTable
            = new Dictionary<string, string>
        {
            { HtmlDialogApiConstants.ApiVersion, Atlas_2013_6 },
            { HtmlDialogApiConstants.GetMemberApiVersionFunction, Atlas_2013_6 },
            { HtmlDialogApiConstants.ArgumentsProperty, Atlas_2013_6 },
            { HtmlDialogApiConstants.DialogResultsProperty, Atlas_2013_6 },
            { HtmlDialogApiConstants.ThemeNameProperty, Atlas_2013_6 },
            { HtmlDialogApiConstants.ThemeColorProperty, Atlas_2013_6 },
            { HtmlDialogApiConstants.InterceptCloseEvent, Atlas_2013_6 },
            { HtmlDialogApiConstants.CancelCloseFunction, Atlas_2013_6 },
            { HtmlDialogApiConstants.CloseFunction, Atlas_2013_6 },
            { HtmlDialogApiConstants.SetThemeFunction, Atlas_2013_6 },
            { HtmlDialogApiConstants.SetMinWidthFunction, Atlas_2013_6 },
            { HtmlDialogApiConstants.SetMinHeightFunction, Atlas_2013_6 },
            { HtmlDialogApiConstants.SetMaxWidthFunction, Atlas_2013_6 },
            { HtmlDialogApiConstants.SetMaxHeightFunction, Atlas_2013_6 },
            { HtmlDialogApiConstants.SetWidthFunction, Atlas_2013_6 },
            { HtmlDialogApiConstants.SetHeightFunction, Atlas_2013_6 },
            { HtmlDialogApiConstants.SetResizableFunction, Atlas_2013_6 },

            // new for dialog-promise API version 2013.10
            { HtmlDialogApiConstants.ArgumentProperty, Atlas_2013_10 },
            { HtmlDialogApiConstants.DialogResultProperty, Atlas_2013_10 },

            // new for dialog-promise API version 2013.8
            { HtmlDialogApiConstants.getStatusCode,      Atlas_2013_8 },
        };
    }
}
