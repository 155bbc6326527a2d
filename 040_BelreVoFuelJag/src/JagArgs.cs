/*
 * Carries the input XML and launch mode into the Jag window, and the output string and whether OK
 * was pressed back out.
 */
namespace BelreVo.Fuel.Jag
{
    public class JagArgs
    {
        public JagArgs(Operation launchMode, string xml = null) : this(xml)
        {
            LaunchMode = launchMode;
        }

        public JagArgs(string xml = null)
        {
            InputString = xml;
            OutputString = null;
        }

        public string InputString;
        public string OutputString;
        public Operation LaunchMode;
        public bool WasOkPressed;
    }
}
