/*
 * Turns a NavState into name/value pairs by reflecting over its public instance properties, so the
 * property names themselves become the published keys.
 */
using System.Collections;
using System.Collections.Generic;
using System.Reflection;

namespace BelreVo.Platform.Browser
{
    public class NavStateEnumerator : IEnumerable<KeyValuePair<string, object>>
    {
        private readonly NavState navState;

        public NavStateEnumerator(NavState navState)
        {
            this.navState = navState;
        }

        public IEnumerator<KeyValuePair<string, object>> GetEnumerator()
        {
            // Any public instance property added to NavState becomes a key automatically.
            // Reflection does not promise a fixed property order, so callers must not rely on one.
            PropertyInfo[] properties = navState.GetType().GetProperties(BindingFlags.Instance | BindingFlags.Public);
            foreach (PropertyInfo property in properties)
            {
                string key = property.Name;
                object value = property.GetValue(navState, null);

                yield return new KeyValuePair<string, object>(key, value);
            }
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }
}
