using System;
using System.ComponentModel;
using System.Globalization;

namespace BelreVo.Platform.Application.ICS.General
{
  /// <summary>
  /// Converts an enum value to and from its type alias; a value without an alias converts by name.
  /// </summary>
  public class EnumTypeConverter : EnumConverter {
    public EnumTypeConverter(Type type) : base(type) {
    }

    public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value) {
      Enum e;
      var text = value as string;
      if (text != null && EnumExtensionMethods.TryGetEnumFromTypeAlias(EnumType, text, out e)) {
        return e;
      }
      return base.ConvertFrom(context, culture, value);
    }

    public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destinationType) {
      String typeAlias;
      var e = value as Enum;
      if (destinationType == typeof(string) && e != null && e.TryGetTypeAlias(out typeAlias)) {
        return typeAlias;
      }
      return base.ConvertTo(context, culture, value, destinationType);
    }
  }
}
