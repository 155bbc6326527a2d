/*
 * Wraps an IDWidgetWPFControl in an IdWidgetDelegate and exposes that delegate's public methods
 * for calls by reflection. GetMethods lists the public methods whose declaring type has the name
 * IdWidgetDelegate, skipping special-name members such as property accessors. InvokeMethod runs a
 * chosen MethodInfo against the wrapped instance.
 */
using SyneTia;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace BelreVo.Platform.Browser.Toolbar
{
    public class IdWidgetAdapter
    {
        private readonly IdWidgetDelegate idWidgetDelegate;

        public IdWidgetAdapter(IDWidgetWPFControl idWidget)
        {
            idWidgetDelegate = new IdWidgetDelegate(idWidget);
        }

        public IEnumerable<MethodInfo> GetMethods()
        {
            var widgetType = typeof(IdWidgetDelegate);

            // Comparing declaring type names drops methods inherited from object, such as ToString
            // and GetHashCode.
            return widgetType.GetMethods().Where(method => (method.DeclaringType.Name == widgetType.Name) && !(method.IsSpecialName));
        }

        public MethodInfo GetMethod(string name)
        {
            // Returns null for an unknown name and throws AmbiguousMatchException if the name is
            // overloaded.
            return typeof(IdWidgetDelegate).GetMethod(name);
        }

        public object InvokeMethod(MethodInfo method, object[] args)
        {
            return method.Invoke(idWidgetDelegate, args);
        }
    }
}
