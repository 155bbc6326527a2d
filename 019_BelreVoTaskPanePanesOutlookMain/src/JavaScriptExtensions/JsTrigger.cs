using System.Collections.Generic;

namespace BelreVo.TaskPane.Panes.OutlookMain.JavaScriptExtensions
{
    /// <summary>
    /// Definition of a KeyValue pair
    /// </summary>
    internal class JsKeyValuePair
    {
        #region Properties

        public string Key { get; private set; }
        public string Value { get; private set; }

        #endregion

        public JsKeyValuePair(string key, string value)
        {
            Key = key;
            Value = value;
        }
    }

    /// <summary>
    /// Contains the definition of a Javascript Trigger with a variable number of parameters
    /// </summary>
    internal class JsTrigger
    {
        #region Fields

        /// <summary>
        /// Fields are public and mutable, so a trigger can be changed after it is built.
        /// </summary>
        public string Action;

        /// <summary>
        /// Pairs are kept in the given order and stored as passed, so duplicate keys and a null
        /// list are not rejected here.
        /// </summary>
        public IList<JsKeyValuePair> Parameters;

        #endregion

        public JsTrigger(string action, IList<JsKeyValuePair> parameters)
        {
            Action = action;
            Parameters = parameters;
        }
    }
}
