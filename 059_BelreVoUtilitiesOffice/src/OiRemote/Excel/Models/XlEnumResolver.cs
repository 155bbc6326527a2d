using System;
using System.Collections.Generic;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Resolves Excel interop enum arguments from JSON tokens (int, string name, or float) with friendly errors.
    /// </summary>
    public static class XlEnumResolver
    {
        /// <summary>
        /// Runs <paramref name="apply"/> and appends a friendly error if an Excel-side enum rejection happens.
        /// </summary>
        public static void TryApply(string name, Action apply, List<string> errors)
        {
            // Any exception thrown by apply is caught and recorded under name, so one rejected
            // setting does not stop the caller from applying the rest.
            try
            {
                apply();
            }
            catch (Exception ex)
            {
                errors.Add($"{name}: {ex.Message}");
            }
        }

        /// <summary>
        /// Accepts an integer or the canonical member name string; reports an error if invalid.
        /// Returns true on success, and sets <paramref name="value"/>; otherwise returns false and errors are populated.
        /// </summary>
        public static bool TryResolve<TEnum>(object? token, out int value, List<string> errors)
            where TEnum : struct, Enum
        {
            // A null token means the value was not supplied: it returns false without adding an
            // error, so TryResolveAndApply skips it silently.
            if (token == null)
            {
                value = 0;
                return false;
            }

            // JSON integers arrive as long, so this branch handles the usual numeric input; the
            // value is narrowed to int for the interop call.
            if (token is long l)
            {
                value = (int)l;
                return true;
            }

            if (token is int i)
            {
                value = i;
                return true;
            }

            if (token is string s)
            {
                // xlNone is matched before the enum lookup, so it resolves to -4142 even when
                // TEnum has no member of that name.
                if (s.Equals("xlNone", StringComparison.OrdinalIgnoreCase))
                {
                    // Excel uses -4142 for xlNone.
                    value = -4142;
                    return true;
                }

                // Name matching ignores case, so "xlLine" and "XLLINE" resolve to the same member.
                if (Enum.TryParse<TEnum>(s, ignoreCase: true, out var enumValue))
                {
                    value = Convert.ToInt32(enumValue);
                    return true;
                }

                value = 0;
                errors.Add($"'{s}' is not a valid {typeof(TEnum).Name} value");
                return false;
            }

            // A float is rejected rather than rounded; the message suggests the truncated integer,
            // e.g. 4.0 suggests 4.
            if (token is double d)
            {
                value = 0;
                errors.Add($"Expected integer or string for {typeof(TEnum).Name}, got a float — did you mean {(int)d}?");
                return false;
            }

            value = 0;
            errors.Add($"Expected integer or string for {typeof(TEnum).Name}, got {token.GetType().Name}");
            return false;
        }

        /// <summary>
        /// Resolve then invoke apply; resolve failures are captured without calling apply.
        /// </summary>
        public static void TryResolveAndApply<TEnum>(object? token, Action<int> apply, List<string> errors)
            where TEnum : struct, Enum
        {
            // When resolving fails, apply is never called, and the resolve error is the only one
            // recorded for this token.
            if (!TryResolve<TEnum>(token, out var value, errors))
            {
                return;
            }

            TryApply(typeof(TEnum).Name, () => apply(value), errors);
        }
    }
}
