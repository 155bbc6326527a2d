/*
 * Converts a dictionary that maps query text to cached results into a UTF-8 XML string, and turns
 * that string back into the dictionary. On the way out, each entry becomes an FQLResult. SetData
 * flattens a scalar, a one-dimensional array or a two-dimensional array into row and column counts
 * plus one flat row-major array. It swaps nulls and the shared #NUM and #Value error instances for
 * string markers. SerializeData puts the results under a Schema root that also carries a version
 * and a timestamp. DeserializeData parses that XML, rebuilds each value through GetData, and hands
 * back the schema through an out parameter.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml;
using System.Xml.Serialization;
using BelreVo.Platform.Xml;

namespace BelreVo.LEO.CoiHook
{
    /// <summary>
    /// The root element is "Schema", with Version and Timestamp as attributes. Each result is
    /// written as its own repeated FQL element directly under the root, with no wrapping list
    /// element.
    /// </summary>
    [Serializable]
    [XmlRoot("Schema")]
    public class CacheSheetXMLSchema
    {
        #region Data

        [XmlAttribute]
        public double Version = Constants.sheetCacheDataVersion;

        [XmlAttribute]
        public long Timestamp;

        [XmlElement("FQL")]
        public List<FQLResult> Results;

        #endregion


        #region Methods

        /// <summary>
        /// Builds one FQLResult per entry, in the dictionary's enumeration order, and relies on
        /// SetData for all of the flattening.
        /// </summary>
        private static List<FQLResult> ConvertDictionaryToList( Dictionary<string, object> dataDictionary )
        {
            var retVal = new List<FQLResult>( );
            foreach ( var item in dataDictionary )
            {
                var fqlResult = new FQLResult( ) { Query = item.Key };
                fqlResult.SetData( item.Value );
                retVal.Add( fqlResult );
            }
            return retVal;
        }

        /// <summary>
        /// Uses the indexer rather than Add, so if two results share a Query text the later one
        /// overwrites the earlier one instead of throwing.
        /// </summary>
        private static Dictionary<string, object> ConvertListToDictionary( IEnumerable<FQLResult> dataList )
        {
            var retVal = new Dictionary<string, object>( );
            foreach ( var item in dataList )
            {
                retVal[ item.Query ] = item.GetData( );
            }
            return retVal;
        }

        private static string Utf8ByteArrayToString( byte[] characters )
        {
            var encoding = new UTF8Encoding();
            return encoding.GetString( characters );
        }

        private static byte[] StringToUtf8ByteArray( string pXmlString )
        {
            var encoding = new UTF8Encoding();
            return encoding.GetBytes( pXmlString );
        }

        //======================================================================    
        // Serialize an object into an UTF-8 formatted XML string.
        public static string SerializeData( Dictionary<string, object> dictionaryData, long timestamp )
        {
            var dataList = ConvertDictionaryToList( dictionaryData );

            var pMemoryStream = new MemoryStream( );
            var serializer = SerializerFactory.GetSerializer(typeof( CacheSheetXMLSchema ));
            // The writer wraps pMemoryStream. The return line reads the bytes back through
            // writer.BaseStream, which is that same stream.
            var writer = new XmlTextWriter( pMemoryStream, Encoding.UTF8 );
            var schema = new CacheSheetXMLSchema( ) { Results = dataList, Timestamp = timestamp };
            serializer.Serialize( writer, schema );
#pragma warning disable 1591
            // The serialized bytes are decoded as UTF-8 into the string the caller stores.
            return Utf8ByteArrayToString( ( ( MemoryStream )writer.BaseStream ).ToArray( ) );
#pragma warning restore 1591
        }

        //======================================================================    
        // Deserialize an object from its UTF-8 formatted XML portrayal and out the schema's metadata.
        public static Dictionary<string, object> DeserializeData( string pXmlizedString, out CacheSheetXMLSchema schema )
        {
            var serializer = SerializerFactory.GetSerializer(typeof( CacheSheetXMLSchema ));
            // Re-encodes the string as UTF-8 bytes so the serializer reads a stream that matches
            // the UTF-8 encoding SerializeData wrote.
            var memStream = new MemoryStream( StringToUtf8ByteArray( pXmlizedString ) );
            // The "as" cast yields null instead of throwing when the root is not this type.
            // Malformed XML still makes XmlSerializer throw.
            schema = serializer.Deserialize( memStream ) as CacheSheetXMLSchema;
            // When the cast failed, both the returned dictionary and the out schema are null.
            return ( schema != null ) ? ConvertListToDictionary( schema.Results ) : null;
        }
        #endregion
    }

    /// <summary>
    /// One cached query result, stored as a row count, a column count and a flat row-major array of
    /// cell values.
    /// </summary>
    public class FQLResult
    {
        #region Data

        [XmlElement("Q")]
        public string Query;

        [XmlElement("R")]
        public int Rows;

        [XmlElement("C")]
        public int Columns;

        [XmlElement("D")]
        public object[] Data;

        /// <summary>
        /// Set for two-dimensional data, so a single column of it is not read back as a
        /// one-dimensional array; left out of the XML when not set.
        /// </summary>
        [XmlElement("T")]
        [DefaultValue(false)]
        public bool IsTable;

        #endregion


        #region Methods

        public void SetData( object dataArg )
        {
            if ( dataArg == null )
            {
                Rows = 0;
                Columns = 0;
            }
            else if ( dataArg is object[,] )
            {
                var multiData = dataArg as object[,];
                Rows = multiData.GetLength( 0 );
                Columns = multiData.GetLength( 1 );
                IsTable = true;
                // Cells are copied row by row, so the cell at [row, col] lands at index
                // row*Columns+col, which is the order GetData reads them back in.
                Data = new object[ Rows * Columns ];
                int i = 0;
                for ( int row = 0; row < Rows; row++ )
                {
                    for ( int col = 0; col < Columns; col++ )
                    {
                        if ( multiData[ row, col ] == null )
                        {
                            // Null cells are stored as the NA marker, and GetData turns the marker
                            // back into null for multi-cell results.
                            Data[ i++ ] = Constants.NA;
                        }
                        else
                        {
                            Data[ i++ ] = multiData[ row, col ];
                        }
                    }
                }
            }
            else if ( dataArg is object[] )
            {
                var arrayData = dataArg as object[];
                // An empty object[] gives Rows 0 and Columns 1, which GetData reads back as an
                // empty one-dimensional array, not as null.
                Rows = arrayData.Length;
                Columns = 1;
                Data = new object[ Rows ];
                for ( int row = 0; row < Rows; row++ )
                {
                    if ( arrayData[ row ] == null )
                    {
                        Data[ row ] = Constants.NA;
                    }
                    else
                    {
                        Data[ row ] = arrayData[ row ];
                    }
                }
            }
            else
            {
                Data = new object[1];
                // The == here is between object references, so only the shared ErrNum and ErrValue
                // instances are swapped for markers. Any other value is stored as it is.
                if ( dataArg == Constants.ErrNum )
                {
                    Data[ 0 ] = Constants.Num;
                }
                else if ( dataArg == Constants.ErrValue )
                {
                    Data[ 0 ] = Constants.Value;
                }
                else
                {
                   Data[ 0 ] = dataArg;
                }
                Columns = 1;
                Rows = 1;
            }
        }

        /// <summary>
        /// The checks run in a fixed order: 0x0 gives null; 1x1 gives a scalar, even when the
        /// original was a one-element array or a 1x1 table; a single column without IsTable gives a
        /// one-dimensional array; everything else gives a two-dimensional array.
        /// </summary>
        public object GetData( )
        {
            if ( Rows == 0 && Columns == 0 )
            {
                return null;
            }
            else if ( Rows == 1 && Columns == 1 )
            {
                // The NA marker is not converted on this path, so a one-element array holding null
                // comes back as the "@NA" string. Any stored string equal to "#NUM" or "#Value"
                // comes back as the matching error instance.
                switch( Data[ 0 ] as string )
                {
                    case Constants.Num:
                        return Constants.ErrNum;
                    case Constants.Value:
                        return Constants.ErrValue;
                    default:
                        return Data[ 0 ];
                }
            }
            else if ( Columns == 1 && !IsTable )
            {
                // For example, a three-element array gives Rows 3 and Columns 1 with IsTable
                // false, so it is rebuilt as object[3].
                var array = new object[ Rows ];
                for ( int row = 0; row < Rows; row++ )
                {
                    if ( Constants.NA.Equals( Data[ row ] ) )
                    {
                        array[ row ] = null;
                    }
                    else
                    {
                        array[ row ] = Data[ row ];
                    }
                }
                return array;
            }
            else
            {
                var array = new object[ Rows, Columns ];
                int i = 0;
                for ( int row = 0; row < Rows; row++ )
                {
                    for ( int col = 0; col < Columns; col++ )
                    {
                        // If Data is shorter than Rows*Columns, the remaining cells stay null. The
                        // break ends only the inner loop, but each later row then breaks at once.
                        if ( i >= Data.Length )
                        {
                            break;
                        }
                        var val = Data[ i++ ];
                        if ( Constants.NA.Equals( val ) )
                        {
                            array[ row, col ] = null;
                        }
                        else
                        {
                            array[ row, col ] = val;
                        }
                    }
                }
                return array;
            }
        }
        #endregion
    }

}
