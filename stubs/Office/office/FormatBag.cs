// Stands in for Office: the format objects of shapes, text and cells (Fill, Line, Shadow, ThreeD, Font,
// ParagraphFormat, ...) as one property bag: a value set is read back, and a property not yet set reads as a
// nested bag, so that chains such as Font.Color.RGB can be set.
using System.Collections.Generic;
using System.Dynamic;

namespace Microsoft.Office.Core
{
    public class FormatBag : DynamicObject
    {
        private readonly Dictionary<string, object> _values = new Dictionary<string, object>();

        public override bool TryGetMember(GetMemberBinder binder, out object result)
        {
            if (!_values.TryGetValue(binder.Name, out result))
                _values[binder.Name] = result = new FormatBag();
            return true;
        }

        public override bool TrySetMember(SetMemberBinder binder, object value)
        {
            _values[binder.Name] = value;
            return true;
        }

        public override IEnumerable<string> GetDynamicMemberNames() => _values.Keys;
    }
}
