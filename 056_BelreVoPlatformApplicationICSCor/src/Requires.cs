using System;

namespace BelreVo.Platform.Application.ICS.Core
{
    /// <summary>
    /// Argument checks of the model objects.
    /// </summary>
    public static class Requires
    {
        public static void NotNull<T>(T value, string parameterName = null) where T : class
        {
            if (value == null)
            {
                throw new ArgumentNullException(parameterName);
            }
        }
    }
}
