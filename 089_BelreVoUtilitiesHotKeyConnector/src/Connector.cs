using System;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using System.Runtime.InteropServices;
using System.Xml.Linq;
using BelreVo.Interop.Hotkey;
using BelreVo.Utilities.HotKeyConnector.Models;
using BelreVo.Utilities.Office;

namespace BelreVo.Utilities.HotKeyConnector
{
    /// <summary>
    ///     Concrete client-facing type for Hotkey Connector assembly.
    /// </summary>
    /// <remarks>
    ///     <para>This type is COM interop enabled.</para>
    /// </remarks>
    [Guid( "75702E91-2006-478E-9103-60194BDC4FE1" )]
    [ProgId( "HotKeyConnector.Connector" )]
    [ClassInterface( ClassInterfaceType.AutoDispatch ), ComVisible( true )]
    public class Connector : IHotkey
    {
        /// <summary>
        ///     Gets the Hot Keys as XML from the settings server.
        /// </summary>
        /// <returns>
        ///     The XML document as a string.
        /// </returns>
        public string GetHotKeysXml()
        {
            try
            {
                // Sections are added in the order macros, keys, hot keys; a section whose
                // GetXElement returns null adds nothing.
                var root = new XElement( @"AllHotKeys" );

                var macros = new Macros();
                root.Add( macros.GetXElement() );

                // Keys.GetXElement has no catch of its own, so if the key XML is missing or
                // malformed, the whole call returns null.
                root.Add( Keys.GetXElement() );

                var hotKeys = new HotKeys();
                root.Add( hotKeys.GetXElement() );

                return root.ToString();
            }
            catch( Exception e )
            {
                OfficeLogger.Error( e );
                // COM callers get null rather than an exception; details are only written to the
                // log.
                return null;
            }
        }

        private void OutputXmlToFile( XElement xml )
        {
            try
            {
                var desktop = System.Environment.GetFolderPath( System.Environment.SpecialFolder.Desktop );
                var path = Path.Combine( desktop, @"Output.xml" );

                File.WriteAllText( path, xml.ToString() );
            }
            catch( Exception e )
            {
                OfficeLogger.Error( e );
            }
        }
    }
}
