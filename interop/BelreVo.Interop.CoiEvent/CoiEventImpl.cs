// Interop assembly of the program's native COI event, written from its callers: they create it
// as `new CoiEventImplClass()`, `new CoiEventImpl()`, CreateObject("CoiEvent.CoiEventImpl") or by
// its CLSID, fill in ActionID and properties, and post it to the director.
using System.Collections.Generic;
using System.Runtime.InteropServices;
using BelreVo.Interop.CoiDirector;

namespace BelreVo.Interop.CoiEvent
{
    /// <summary>
    /// Coclass interface of the event.
    /// </summary>
    [ComImport, Guid("12F29B70-8A0C-45DE-A197-39B92AAAE4B5"), CoClass(typeof(CoiEventImplClass))]
    public interface CoiEventImpl : ICoiEvent2
    {
    }

    /// <summary>
    /// An ActionID and its named properties; names are matched exactly, and a property the event
    /// lacks reads as null.
    /// </summary>
    [ComVisible(true), Guid("1BB6CE9C-DE18-4925-9BF1-D41575E61AFC"), ProgId("CoiEvent.CoiEventImpl")]
    [ClassInterface(ClassInterfaceType.None)]
    public class CoiEventImplClass : CoiEventImpl
    {
        private readonly Dictionary<string, object> _properties = new Dictionary<string, object>();

        public string ActionID { get; set; }

        public void SetProperty(string name, object value)
        {
            _properties[name] = value;
        }

        public object GetProperty(string name)
        {
            object value;
            return name != null && _properties.TryGetValue(name, out value) ? value : null;
        }

        public bool PropertyExists(string name)
        {
            return name != null && _properties.ContainsKey(name);
        }
    }
}
