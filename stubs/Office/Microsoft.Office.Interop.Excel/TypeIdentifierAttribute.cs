// Stands in for Office: no type library stands behind this assembly.
using System;

namespace Microsoft.Office.Interop.Excel
{
    /// <summary>
    /// The parts' copies of Office types carry [TypeIdentifier], written for types embedded in a caller.
    /// Here they are the library itself, and a compiler hides a referenced assembly's types that carry
    /// System.Runtime.InteropServices.TypeIdentifierAttribute. Inside this namespace the name resolves to
    /// this attribute first, so the copies build unchanged as ordinary types that other assemblies see.
    /// </summary>
    [AttributeUsage(AttributeTargets.Interface | AttributeTargets.Enum | AttributeTargets.Delegate | AttributeTargets.Struct)]
    internal sealed class TypeIdentifierAttribute : Attribute
    {
        public TypeIdentifierAttribute()
        {
        }

        public TypeIdentifierAttribute(string scope, string identifier)
        {
        }
    }
}
