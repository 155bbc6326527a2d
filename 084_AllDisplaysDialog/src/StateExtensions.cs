using BelreVo.Platform.ApplicationInterface;

namespace AllDisplaysDialog
{
    public static class StateExtensions
    {
        // reads a string value from the host state, falling back to an empty string when the key is missing
        public static string Read(this IApplicationState state, string key)
        {
            string value;
            // A missing key is logged as an error and returns an empty string, never null.
            if (state.Read<string>(key, out value))
                return value;

            Logger.Log(Logger.Level.Error, "failed to read state key: " + key);
            return string.Empty;
        }
    }
}
