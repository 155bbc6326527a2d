/*
 * Reads the current region's key definitions as one XML string setting and wraps the parsed
 * element in KeysRoot.
 */
using System.Xml.Linq;
using BelreVo.Utilities.Atlas.Settings;
using BelreVo.Utilities.Office;

namespace BelreVo.Utilities.HotKeyConnector.Models
{
    public static class Keys
    {
        private static readonly string keysBasePath = Region.BasePath + "/Keys";

        public static XElement GetXElement()
        {
            // Parse throws on null or malformed text, and the exception propagates to the caller.
            var xml = XElement.Parse( GetKeysXml() );
            var root = new XElement( "KeysRoot" );
            root.Add( xml );

            return root;
        }

        private static string GetKeysXml()
        {
            var path = keysBasePath;
            // The setting name is the region name itself, read under the Keys path.
            var name = Region.Current;

            return AtlasSettingsManager.Instance.GetValue( path, name );
        }
    }
}
