/*
 * Turns the Actions settings into Macro records, one per setting whose name contains a slash and
 * whose value is a JSON object with the expected fields. The parameterless constructor reads those
 * settings through AtlasSettingsManager. The list is serialized through HotKeyBase inside a
 * MacrosRoot element.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Xml.Linq;
using System.Xml.Serialization;
using BelreVo.Utilities.Atlas.Settings;
using BelreVo.Utilities.Office;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.Utilities.HotKeyConnector.Models
{
    public class Macros : HotKeyBase
    {
        /// <summary>
        /// Each entry is written as a Macro element whose attributes come from the Macro fields.
        /// </summary>
        [XmlElement( "Macro" )]
        public List<Macro> MacroList = new List<Macro>();

        public Macros()
            : this( GetActions() )
        {
        }

        public Macros( SettingList settings )
        {
            foreach( var macroItem in settings )
            {
                // Macro's constructor runs before SafeAdd, so a malformed item is logged and
                // skipped here.
                try
                {
                    SafeAdd( new Macro( macroItem ) );
                }
                catch( Exception e )
                {
                    OfficeLogger.Error( e );
                }
            }
        }

        protected override XElement GetDataXElement()
        {
            return new XElement( "Data",
                new XAttribute( @"vendor", @"BelreVo" ),
                new XAttribute( @"application", @"Hot Keys" ),
                new XAttribute( @"version", @"3.0" ),
                new XAttribute( @"XMLVersion", @"9D628584-AE90-4115-B133-E825B793F411" )
            );
        }

        protected override string GetParentTag()
        {
            return @"MacrosRoot";
        }

        public void SafeAdd( Macro macro )
        {
            try
            {
                MacroList.Add( macro );
            }
            catch( Exception e)
            {
                OfficeLogger.Error( e );
            }
        }

        /// <summary>
        /// Reads "RalroMex/Hotkeys/Excel/Actions". That is either the client's non-empty result or
        /// the defaults entries whose names start with that path.
        /// </summary>
        public static SettingList GetActions()
        {
            return AtlasSettingsManager.Instance.GetSettings( $@"{Region.BasePath}/Actions" );
        }

        public class Macro
        {
            [XmlAttribute( @"ActionID" )]
            public string ActionId;

            [XmlAttribute]
            public string PermanentName;

            [XmlAttribute]
            public string FriendlyName;

            [XmlAttribute]
            public string Category;

            [XmlAttribute]
            public string DefaultKey;

            [XmlAttribute]
            public string Importance;

            [XmlAttribute]
            public string Application;

            [XmlAttribute]
            public string Comments;

            /// <summary>
            /// Needed by XmlSerializer to create instances.
            /// </summary>
            public Macro()
            {
            }

            public Macro( Setting macroItem )
            {
                var fullPath = macroItem.Name;
                // Example: "RalroMex/Hotkeys/Excel/Actions/SaveAll" gives PermanentName "SaveAll".
                // A name without a slash throws, and the list constructor logs and skips it.
                var lastSlash = fullPath.LastIndexOf( '/' );

                if( lastSlash == -1 )
                {
                    throw new ApplicationException( "Incorrectly formatted macro name." );
                }

                PermanentName = fullPath.Substring( lastSlash + 1 );
                // The value must deserialize to a JSON object; the cast fails for any other JSON
                // shape.
                var data = (JObject)JsonConvert.DeserializeObject( macroItem.Value );

                FriendlyName = data[ @"FriendlyName" ].Value<string>();
                ActionId = data[ @"ActionID" ].Value<string>();
                Category = data[ @"Category" ].Value<string>();
                // The JSON key Priority is stored as Importance.
                Importance = data[ @"Priority" ].Value<string>();
                Application = data[ @"Application" ].Value<string>();
                Comments = data[ @"Comments" ].Value<string>();
                // DefaultKey is not read from the JSON, so it is always serialized as an empty
                // string.
                DefaultKey = string.Empty;
            }
        }
    }
}
