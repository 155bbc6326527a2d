namespace BelreVo.Interop.VBA
{
  using System;

  /// <summary>
  /// _Collection carries [TypeIdentifier], written for a type embedded in a caller; here it is the
  /// declaration itself, and a compiler hides a referenced assembly's types that carry
  /// System.Runtime.InteropServices.TypeIdentifierAttribute. Inside this namespace the name resolves
  /// to this attribute first, so the copy builds unchanged as an ordinary type that other assemblies
  /// (110's VBA collection helpers) see.
  /// </summary>
  [AttributeUsage(AttributeTargets.Interface)]
  internal sealed class TypeIdentifierAttribute : Attribute
  {
  }
}
