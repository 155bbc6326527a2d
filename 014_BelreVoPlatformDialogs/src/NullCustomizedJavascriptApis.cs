namespace BelreVo.Platform.Dialogs
{
    using BelreVo.Platform.Dialogs.JavaScriptUtilities;

    /// <summary>
    /// Default behavior for a CustomizedJavascriptApis: It does not register or do anything with any Javascript functions.
    /// </summary>
    public class NullCustomizedJavascriptApis : CustomizedJavascriptApisRegistryInterface
    {
        #region public methods

        /// <summary>
        /// Registers no customized Javascript functions.
        /// </summary>
        /// <param name="registry">
        /// The registry through which new Javascript functions would be registered inside the browser.
        /// </param> 
        public void RegisterCustomizedFunctions(JsRegistryWrapper registry)
        {
        }

        /// <summary>
        /// Registers no customized events.
        /// </summary>
        /// <param name="registry">
        /// The registry through which new events would be registered inside the browser.
        /// </param> 
        public void RegisterEventCallback(JsRegistryWrapper registry)
        { 
        }

        /// <summary>
        /// Registers no customized properties.
        /// </summary>
        /// <param name="registry">
        /// The registry through which new properties would be registered inside the browser.
        /// </param> 
        public void RegisterCustomizedProperty(JsRegistryWrapper registry)
        { 
        }

        /// <summary>
        /// Sets no customized property values.
        /// </summary>
        /// <param name="setPropertyDelegate">
        /// Delegate through which the application can set customized properties,
        /// Which mean whatever properties it sends will be exposed to the browser Javascript layer. <see cref="SetPropertyDelegate"/>
        /// </param>
        public void SetCustomizedProperties(SetPropertyDelegate setPropertyDelegate)
        {
        }
        #endregion
    }
}
