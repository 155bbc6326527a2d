/*
 * Merges the key mappings for the Common base region with those for the current region, keying
 * both by their shortcut text. A region entry therefore replaces the base entry with the same
 * shortcut. Shortcuts come from the last segment of each setting name. The final key is rewritten
 * as Chr(n) when its Windows-1252 byte exceeds 127.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Text;
using BelreVo.Utilities.Atlas.Settings;
using BelreVo.Utilities.Office;

namespace BelreVo.Utilities.HotKeyConnector.Models
{
    [SuppressMessage( "ReSharper", "SuggestVarOrType_SimpleTypes" )]
    public static class Mappings
    {
        private static readonly string MappingsBasePath = $@"{Region.BasePath}/Mappings";

        /// <summary>
        /// Example: "A" encodes to 65 and is returned unchanged; "é" encodes to 233 and becomes
        /// "Chr(233)".
        /// </summary>
        private static string AsRalroMexAscii( string key )
        {
            var extended = ToExtendedAscii( key );

            if( extended <= 127 )
            {
                return key;
            }

            return @"Chr(" + extended + @")";
        }

        private static byte ToExtendedAscii( string key )
        {
            var extended = Encoding.GetEncoding( @"Windows-1252" );
            // Only the first byte counts. An empty key encodes to no bytes, so the indexing
            // throws.
            return extended.GetBytes( key )[ 0 ];
        }

        /// <summary>
        /// Example: a name ending in "/Common/Ctrl é" gives "Ctrl Chr(233)". For "a/b/X/" the split
        /// gives ["a","b","X",""], so the result is "X/".
        /// </summary>
        public static string GetShortcut( Setting setting )
        {
            var shortcut = setting.Name;
            var parts = shortcut.Split( @"/".ToCharArray() );

            var pathEndedInSlash = shortcut.EndsWith( @"/" );

            if( pathEndedInSlash )
            {
                return parts[ parts.Length - 2 ] + @"/";
            }

            var keys = parts[ parts.Length - 1 ].Split( ' ' );
            keys[ keys.Length - 1 ] = AsRalroMexAscii( keys.Last() );

            return string.Join( " ", keys );
        }

        private static Dictionary<string, Setting> GetShortCutMappings( SettingList settings )
        {
            Dictionary<string, Setting> result = new Dictionary<string, Setting>();

            foreach( Setting item in settings )
            {
                var shortcut = GetShortcut( item );
                // Two settings in one list with the same shortcut make Add throw, and nothing in
                // this method catches it.
                result.Add( shortcut, item );
            }

            return result;
        }

        public static IEnumerable<Setting> GetMappingSettings()
        {
            var baseDictionary = GetShortCutMappings( GetBaseMappings() );
            var customDictionary = GetShortCutMappings(GetCurrentRegionMappings() );

            // Base entries are added only where the region has no entry for that shortcut, so the
            // region's setting wins.
            foreach( var kvp in baseDictionary )
            {
                try
                {
                    if( !customDictionary.ContainsKey( kvp.Key ) )
                    {
                        customDictionary.Add( kvp.Key, kvp.Value );
                    }
                }
                catch( Exception e )
                {
                    OfficeLogger.Error( e );
                }
            }

            return customDictionary.Values.ToList();
        }

        private static SettingList GetBaseMappings()
        {
            // Example: "RalroMex/Hotkeys/Excel/Mappings/Common".
            var path = $"{MappingsBasePath}/{Region.BaseRegionName}";
            return AtlasSettingsManager.Instance.GetSettings( path );
        }

        private static SettingList GetCurrentRegionMappings()
        {
            var path = $"{MappingsBasePath}/{Region.Current}";
            return AtlasSettingsManager.Instance.GetSettings( path );
        }
    }
}
