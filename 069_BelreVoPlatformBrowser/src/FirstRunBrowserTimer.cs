/*
 * A browser timer that adds " first_run=true" to its info string before passing it to the base
 * timer.
 */
using BelreVo.Platform.Browser;

namespace BelreVo.Platform.Browser
{
    public class FirstRunBrowserTimer : BrowserTimer
    {
        private const string FIRST_RUN_TAG = " first_run=true";

        public FirstRunBrowserTimer(string info) : base(info + FIRST_RUN_TAG){}

    }
}
