/*
 * Declares the hooks a dialog client implements to add its own JavaScript functions, event
 * callbacks and properties to a namespaced registry wrapper, and to push property values through a
 * supplied setter.
 */
namespace BelreVo.Platform.Dialogs
{
    using JSUtilities = BelreVo.Platform.Dialogs.JavaScriptUtilities;

    /// <summary>
    /// Passed to SetCustomizedProperties; called with a property name and the value to assign to
    /// it.
    /// </summary>
    public delegate void SetPropertyDelegate(string propertyName, object value);

    public interface CustomizedJavascriptApisRegistryInterface
    {
        void RegisterCustomizedFunctions(JSUtilities.JsRegistryWrapper registry);

        void RegisterEventCallback(JSUtilities.JsRegistryWrapper registry);

        void RegisterCustomizedProperty(JSUtilities.JsRegistryWrapper registry);

        void SetCustomizedProperties(SetPropertyDelegate setPropertyDelegate);
    }
}
