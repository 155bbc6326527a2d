using System;
using System.Linq;

namespace BelreVo.OiRemote.PrimitiveHandlers.Utils;

/// <summary>
/// Utility functions for parsing primitive names and extracting target IDs
/// </summary>
public static class PrimitiveNameUtils
{
    /// <summary>
    /// Converts primitive full name into promise registry root object and property name.
    /// Example: Presentation.GetInProcessPresentationsInfo -> fdsOiRemotePrimitives.Presentation and GetInProcessPresentationsInfo
    /// Example: Utility.Sleep -> fdsOiRemotePrimitives and Sleep
    /// </summary>
    /// <param name="primitiveFullName">if primitive name is 2 or more parts, it must be
    /// separated with a dot. First part must be current scope, e.g. Presentation.</param>
    /// <exception cref="ArgumentNullException">when parsed primitiveFullName is null</exception>
    /// <exception cref="ArgumentException">when primitiveFullName is empty</exception>
    public static (string, string) PrimitiveNameToJsPromiseRegistryNames(string primitiveFullName)
    {
        if (primitiveFullName == null)
        {
            throw new ArgumentNullException(nameof(primitiveFullName));
        }
        
        // Only empty remains possible after the null check; whitespace is not rejected.
        if (string.IsNullOrEmpty(primitiveFullName))
        {
            throw new ArgumentException("Value cannot be empty.", nameof(primitiveFullName));
        }
        
        // Example: "A.B.C" gives ("fdsOiRemotePrimitives.A.B", "C"), and "Sleep" gives
        // ("fdsOiRemotePrimitives", "Sleep").
        string[] primitiveNameParts = primitiveFullName.Split('.');
        string primitiveRootInSubScope = primitiveNameParts.Length > 1
            ? "." + string.Join(".", primitiveNameParts.Take(primitiveNameParts.Length - 1))
            : "";
        string jsRuntimeVarName = "fdsOiRemotePrimitives" + primitiveRootInSubScope;
        
        // A trailing dot yields an empty property name, which is not rejected.
        string lastPartFullName = primitiveNameParts.Last();
        return (jsRuntimeVarName, lastPartFullName);
    }
}
