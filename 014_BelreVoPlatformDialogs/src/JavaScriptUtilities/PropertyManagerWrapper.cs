/*
 * Binds a PropertyManager to one JavaScript namespace, so properties can be read and updated by
 * name alone. Each call forwards the stored namespace to the manager.
 */
namespace BelreVo.Platform.Dialogs.JavaScriptUtilities
{
    using BelreVo.Platform.Browser.JavascriptRegistration;

    public class PropertyManagerWrapper
    {
        private readonly PropertyManager _propertyManager;

        private readonly string _namespace;

        public PropertyManagerWrapper(PropertyManager propertyManager, string jsNamespace)
        {
            this._propertyManager = propertyManager;
            this._namespace = jsNamespace;
        }

        public object Get(string propertyName)
        {
            return this._propertyManager.Get(propertyName, this._namespace);
        }

        public void Update(string propertyName, object value)
        {
            this._propertyManager.Update(propertyName, this._namespace, value);
        }
    }
}
