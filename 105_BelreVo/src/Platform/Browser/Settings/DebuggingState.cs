using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace BelreVo.Platform.Browser.Settings
{
    /// <summary>
    /// This object aggregates the state of the browser so that it can be used by WebDev for debugging purposes
    /// <see cref="IEnumerable{KeyValuePair{string, object}}"/>
    /// </summary>
    public class DebuggingState : IEnumerable<KeyValuePair<string, object>>
    {
        private readonly BrowserConfiguration browserConfiguration;
        private readonly BrowserState browserState;
        private readonly CustomConfiguration arguments;

        public DebuggingState(BrowserConfiguration browserConfiguration, BrowserState browserState, CustomConfiguration arguments)
        {
            this.browserConfiguration = browserConfiguration;
            this.browserState = browserState;
            this.arguments = arguments;
        }

        /// <summary>
        /// Joins configuration, then state, then arguments without removing duplicates, so one key
        /// can appear more than once.
        /// </summary>
        public IEnumerator<KeyValuePair<string, object>> GetEnumerator()
        {
            return 
                this.browserConfiguration
                    .Concat(this.browserState)
                    .Concat(this.arguments)
                    .GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return this.GetEnumerator();
        }
    }
}
