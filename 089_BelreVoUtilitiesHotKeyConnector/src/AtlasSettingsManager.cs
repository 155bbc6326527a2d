/*
 * Resolves hot-key settings by asking a settings client first and falling back to a local JSON
 * defaults store when the client is missing, throws, or returns nothing. One lazily created
 * instance holds both the client and the defaults. The defaults are read once from a file that is
 * located through the user's component configuration, and they are then cached. Lookups against
 * the defaults rewrite backslash separators as forward slashes before matching, while the client
 * receives the path unchanged.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using System.Linq;
using System.Text;
using BelreVo.Interop.OnlineComponentsAPI;
using BelreVo.Utilities.Atlas.Settings;
using BelreVo.Utilities.HotKeyConnector.Models;
using BelreVo.Utilities.Office;
using Newtonsoft.Json;

namespace BelreVo.Utilities.HotKeyConnector
{
    [SuppressMessage( "ReSharper", "InconsistentNaming" ), SuppressMessage( "ReSharper", "ConvertIfStatementToNullCoalescingExpression" )]
    public class AtlasSettingsManager
    {
        /// <summary>
        /// Created on the first read of Instance and reused afterwards; the model classes reach
        /// settings only through it.
        /// </summary>
        private static AtlasSettingsManager _instance;

        /// <summary>
        /// Stays null when construction throws. Both client lookups check for null and return null,
        /// which sends the caller to the defaults store.
        /// </summary>
        private readonly SettingsClient _client;
        /// <summary>
        /// Filled on first use through DefaultSettings. Because a failed load caches an empty list
        /// rather than null, the file is not read again.
        /// </summary>
        private SettingList _defaultSettings;

        /// <summary>
        /// Exceptions are caught here so that Instance can still be obtained without a working
        /// client.
        /// </summary>
        private AtlasSettingsManager()
        {
            try
            {
                _client = new SettingsClient();
            }
            catch( Exception e )
            {
                OfficeLogger.Error( @"Exception encountered while trying to construct the 'SettingsClient'. The settings fetched will be from the local defaults store.", e );
            }
        }

        public static AtlasSettingsManager Instance => _instance ?? ( _instance = new AtlasSettingsManager() );

        private SettingList DefaultSettings => _defaultSettings ?? ( _defaultSettings = GetDefaultSettings() );

        private SettingList GetDefaultSettings()
        {
            try
            {
                const string guid = @"{83A4CDF8-30C2-44E7-82A9-2F0E078CD468}";
                // Throws ApplicationException when the identifier resolves to no path; the catch
                // below then yields an empty defaults list.
                var file = GetPrometheusFileFromGuidOrHeader( guid );
                var content = new StreamReader( file, Encoding.UTF8 ).ReadToEnd();
                // The file must hold a flat JSON object of string names to string values. Names
                // are compared against forward-slash paths produced by FixPath.
                var dictionary = JsonConvert.DeserializeObject<Dictionary<string, string>>( content );
                return SettingList.FromNameValueDictionary( dictionary );
            }
            catch( Exception e )
            {
                OfficeLogger.Error( e );
                return new SettingList();
            }
        }

        public string GetValue( string path, string name )
        {
            // Null from the client, whether from no client, an exception or a missing value, falls
            // through to the defaults, which also return null on failure.
            return GetValueFromAtlasSettings( path, name ) ?? GetValueFromDefaultStore( path, name );
        }

        public SettingList GetSettings( string path )
        {
            // The client returns null for an empty result (see the Any check below), so an empty
            // client answer still consults the defaults.
            return GetSettingsFromAtlasSettings( path ) ?? GetSettingsFromDefaultStore( path );
        }

        private string GetValueFromDefaultStore( string path, string name )
        {
            try
            {
                // Example: path "RalroMex/Hotkeys/Excel" and name "CurrentRegion" join to
                // "RalroMex/Hotkeys/Excel\CurrentRegion", which becomes
                // "RalroMex/Hotkeys/Excel/CurrentRegion".
                var fixPath = FixPath( path + "\\" + name );
                return DefaultSettings.GetSettingValue( fixPath );
            }
            catch( Exception e )
            {
                OfficeLogger.Error( e );
            }

            return null;
        }

        private SettingList GetSettingsFromDefaultStore( string path )
        {
            try
            {
                var subset = new List<Setting>();
                var fixPath = FixPath( path );

                foreach( var setting in DefaultSettings )
                {
                    // Plain case-insensitive prefix match on the path with forward slashes; "X/Ab" also
                    // matches when "X/A" is requested.
                    if( setting.Name.StartsWith( fixPath, StringComparison.OrdinalIgnoreCase ) )
                    {
                        subset.Add( setting );
                    }
                }

                return SettingList.FromSettings( subset );
            }
            catch( Exception e )
            {
                OfficeLogger.Error( e );
                // Errors give an empty list rather than null, so GetSettings never passes null on
                // from this path.
                return new SettingList();
            }
        }

        private string GetValueFromAtlasSettings( string path, string name )
        {
            try
            {
                if( _client != null )
                {
                    return _client.GetValue( path, name );
                }
            }
            catch( Exception e )
            {
                OfficeLogger.Error( e );
            }

            return null;
        }

        private SettingList GetSettingsFromAtlasSettings( string path )
        {
            try
            {
                if( _client != null )
                {
                    var settings = _client.GetSettings( path );

                    // An empty list is turned into null so that GetSettings falls back to the
                    // defaults.
                    if( settings.Any() )
                    {
                        return settings;
                    }
                }
            }
            catch( Exception e )
            {
                OfficeLogger.Error( e );
            }

            return null;
        }

        private string FixPath( string path )
        {
            // Only separators change; letter case is left as it is.
            return path.Replace( @"\", @"/" );
        }

        /// <summary>
        /// Maps a component identifier to a full file path using the user's current configuration.
        /// An empty result throws rather than returning an unusable path.
        /// </summary>
        private string GetPrometheusFileFromGuidOrHeader( string identifier )
        {
            OfficeLogger.Debug( "Querying OnlineComponents for assembly " + identifier );

            var onlineComponentsConfig = new ConfigFile();
            onlineComponentsConfig.LoadFromUsersCurrentConfig( false );

            var result = onlineComponentsConfig.GetFullPathFromGuid( identifier );

            if( string.IsNullOrEmpty( result ) )
            {
                throw new ApplicationException( "No OnlineComponents information found for: " + identifier );
            }

            OfficeLogger.Debug( "Located assembly: " + result );

            return result;
        }
    }
}
