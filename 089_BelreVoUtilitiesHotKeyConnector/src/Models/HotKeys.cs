/*
 * Builds the list of hot-key bindings from mapping settings. Each setting becomes one HotKey
 * carrying its key combination, its action name and a disabled flag. The parameterless constructor
 * takes the merged base and region mappings from Mappings. The result is serialized through
 * HotKeyBase under a HotKeyCustom element.
 */
using System;
using System.Collections.Generic;
using System.Xml.Linq;
using System.Xml.Serialization;
using BelreVo.Utilities.Atlas.Settings;
using BelreVo.Utilities.Office;

namespace BelreVo.Utilities.HotKeyConnector.Models
{
    [Serializable]
    public class HotKeys : HotKeyBase
    {
        /// <summary>
        /// Each entry is written as a HotKey element with HotKey, Name and Disabled attributes.
        /// </summary>
        [XmlElement( "HotKey" )]
        public List<HotKey> Hotkeys = new List<HotKey>();

        public HotKeys()
            : this( Mappings.GetMappingSettings() )
        {
        }

        public HotKeys( IEnumerable<Setting> mappings )
        {
            foreach( var mapping in mappings )
            {
                AddIfHotKeyHasAction( new HotKey( mapping ) );
            }
        }

        protected override XElement GetDataXElement()
        {
            return new XElement( @"Data",
                new XAttribute( @"vendor", @"BelreVo" ),
                new XAttribute( @"application", @"Hot Keys" ),
                new XAttribute( @"version", @"3.0" ),
                new XAttribute( @"XMLVersion", @"A96B14F9-5726-40ce-B3A9-5823050E453A" ),
                new XAttribute( @"iXMLVersion", @"1" )
            );
        }

        protected override string GetParentTag()
        {
            return @"HotKeyCustom";
        }

        /// <summary>
        /// Deleted mappings have an empty Name and are dropped here. So are settings whose
        /// constructor failed before Name was set, which leaves Name null.
        /// </summary>
        private void AddIfHotKeyHasAction( HotKey hotkey )
        {
            if( !string.IsNullOrWhiteSpace( hotkey.Name ) )
            {
                Hotkeys.Add( hotkey );
            }
        }

        public class HotKey
        {
            private const string Deleted = @"Deleted";

            [XmlAttribute( "HotKey" )]
            public string KeyCombo;

            [XmlAttribute]
            public string Name;

            [XmlAttribute]
            public string Disabled;

            /// <summary>
            /// Needed by XmlSerializer to create instances.
            /// </summary>
            public HotKey()
            {
            }

            public HotKey( Setting setting )
            {
                try
                {
                    KeyCombo = Mappings.GetShortcut( setting );

                    var value = setting.Value;
                    // A value of "deleted" in any case gives Disabled "True" and Name "". A value
                    // of "SaveAll" gives Disabled "False" and Name "SaveAll".
                    var isDeleted = value.Equals( Deleted, StringComparison.OrdinalIgnoreCase );

                    Disabled = isDeleted.ToString();
                    Name = isDeleted ? "" : value;
                }
                catch( Exception e )
                {
                    OfficeLogger.Error( e );
                }
            }
        }
    }
}
