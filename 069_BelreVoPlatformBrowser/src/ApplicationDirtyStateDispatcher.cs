/*
 * Keeps an application-side dirty flag in step with a script-visible property of the same name in
 * the promises-controller namespace. When the flag changes on the native side, the new value is
 * written into the property manager. When the property manager reports a change to this property,
 * the value is read back and copied onto the dirty state. Both registration entry points share one
 * routine that registers the property as get-only and seeds it with the current value.
 */
using BelreVo.Interop.BrowserMp;
using BelreVo.Platform.Browser.JavascriptRegistration;

namespace BelreVo.Platform.Browser
{
    /// <summary>
    /// This is the abstraction for the registration and non-synchronous handling of the application dirty property.
    /// </summary>
    public class ApplicationDirtyStateDispatcher : PropertyNotary
    {
        private readonly ApplicationDirtyState dirtyState;
        private readonly PropertyManager propertyManager;

        private readonly string applicationDirtyProperty;
        private readonly string applicationDirtyNamespace;

        public ApplicationDirtyStateDispatcher(PropertyManager manager, ApplicationDirtyState appState)
        {
            this.propertyManager = manager;
            this.dirtyState = appState;

            this.dirtyState.DirtyStateChanged += dirtyState_OnDirtyStateChanged;

            this.applicationDirtyProperty = GetPropertyName();
            this.applicationDirtyNamespace = GetNamespaceName();

            InitializePropertyInPropertyManager();
        }

        private static string GetPropertyName()
        {
            return "ApplicationDirty";
        }

        private static string GetNamespaceName()
        {
            return JSNamespace.PromisesController;
        }

        private void InitializePropertyInPropertyManager()
        {
            this.propertyManager.PropertyChanged += propertyManager_OnPropertyChanged;
        }

        private void dirtyState_OnDirtyStateChanged()
        {
            this.propertyManager.Update(this.applicationDirtyProperty, this.applicationDirtyNamespace, this.dirtyState.ApplicationDirty);
        }

        public void RegisterPropertiesWithRegistry(PropertyRegistry registry)
        {
            RegisterProperties(registry);
        }

        public void RegisterPromisePropertiesWithRegistry(PropertyRegistry registry)
        {
            RegisterProperties(registry);
        }

        private void RegisterProperties(PropertyRegistry registry)
        {
            registry.RegisterProperty(this.applicationDirtyProperty, this.applicationDirtyNamespace, PropertyAccessType.Get);
            // Seeds the property as soon as it is registered, so script reads the current flag
            // before any change event occurs.
            this.propertyManager.Update(this.applicationDirtyProperty, this.applicationDirtyNamespace, this.dirtyState.ApplicationDirty);
        }

        void propertyManager_OnPropertyChanged(string propertyName, string namespaceName)
        {
            // This handler receives change notices for whatever property the manager reports, so
            // any name and namespace other than this pair is ignored.
            if (namespaceName != this.applicationDirtyNamespace || propertyName != this.applicationDirtyProperty) { return; }

            // A missing value, or one that is not a bool, yields null here and leaves the dirty
            // state unchanged.
            var value = this.propertyManager.Get(propertyName, namespaceName) as bool?;
            if (value != null)
            {
                this.dirtyState.ApplicationDirty = (bool)value;
            }
        }
    }
}
