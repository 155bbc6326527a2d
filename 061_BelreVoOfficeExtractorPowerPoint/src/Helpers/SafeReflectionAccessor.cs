/*
 * Reads a property by name through late-bound reflection and converts it to the caller's type
 * without letting an exception escape. A null target or blank name is rejected first. The raw
 * value is fetched with InvokeMember, then TryConvert tries a direct cast, then an enum mapping,
 * then Convert.ChangeType.
 */
using System.Reflection;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;

public static class SafeReflectionAccessor
{
    public static bool TryGetPropertyValue<TSource, TResult>(
        this TSource targetObject,
        string propertyName,
        out TResult value)
    {
        if (targetObject is null)
        {
            value = default!;
            return false;
        }

        if (string.IsNullOrWhiteSpace(propertyName))
        {
            value = default!;
            return false;
        }

        try
        {
            // Exceptions from a missing property or a throwing getter are caught below and
            // reported as false.
            return TryConvert(
                targetObject.GetType().InvokeMember(
                    propertyName,
                    BindingFlags.GetProperty,
                    binder: null,
                    targetObject,
                    args: null),
                out value);
        }
        catch (Exception)
        {
            value = default!;
            return false;
        }
    }

    private  static bool TryConvert<TResult>(object? raw, out TResult value)
    {
        if (raw is null)
        {
            value = default!;
            // A null property value still counts as success, so true can come with a default
            // result, e.g. 0 for int.
            return true;
        }

        if (raw is TResult typed)
        {
            value = typed;
            return true;
        }

        var targetType = typeof(TResult);
        // Unwraps Nullable so that a target of int? is converted as int.
        var effectiveType = Nullable.GetUnderlyingType(targetType) ?? targetType;

        if (effectiveType.IsEnum)
        {
            try
            {
                // Numbers map to enum members through Convert.ToInt32, e.g. raw 2 becomes the
                // member with value 2, with no check that such a member is defined.
                var enumValue = raw is Enum enumInput && enumInput.GetType() == effectiveType
                    ? enumInput
                    : (raw is Enum rawEnum
                        ? Enum.ToObject(effectiveType, Convert.ToInt32(rawEnum, System.Globalization.CultureInfo.InvariantCulture))
                        : Enum.ToObject(effectiveType, Convert.ToInt32(raw, System.Globalization.CultureInfo.InvariantCulture)));

                value = (TResult)enumValue;
                return true;
            }
            catch
            {
                value = default!;
                return false;
            }
        }

        try
        {
            // Incompatible types are expected; fall through to default.
            var converted = Convert.ChangeType(raw, effectiveType, System.Globalization.CultureInfo.InvariantCulture);
            value = (TResult)converted;
            return true;
        }
        catch
        {
            value = default!;
            return false;
        }
    }
}
