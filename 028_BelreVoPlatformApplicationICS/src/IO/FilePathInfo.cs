/*
 * Describes a location as four strings (volume, directory, file name and signature) and derives
 * parent paths, folder names and display text from them. ParentPath and FolderName read the
 * directory as segments through GuiPath. The static volume helpers treat "Ics_charts:" and
 * "BelreVo:" as one read-only root. An empty name marks a folder, and equality and hashing both
 * use all four fields.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.IO;
using System.Linq;
using System.Text;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Utilities;
using BelreVo.Platform.Application.ICS.Service;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.IO
{
    [JsonObject( MemberSerialization.OptIn )]
    [Serializable]
    public struct FilePathInfo : IEquatable<FilePathInfo>
    {
        #region Attributes
        [JsonProperty( "Volume" )]
        public string Volume
        {
            get { return _volume; }
            set { _volume = value; }
        }
        [JsonProperty( "Directory" )]
        public string Directory
        {
            get { return _directory; }
            set { _directory = value; }
        }
        [JsonProperty( "Name" )]
        public string Name
        {
            get { return _name; }
            set { _name = value; }
        }
        [JsonProperty( "Signature" )]
        public string Signature
        {
            get { return _signature; }
            set { _signature = value.ToUpperInvariant(); } // upper invariant so that data object comparison works
        }
        private string _volume;
        private string _directory;
        private string _name;
        private string _signature;
        #endregion

        #region FilePartInfo object provider

        public FilePathInfo ParentPath
        {
            get
            {
                // a chart path
                if ( !string.IsNullOrEmpty ( Name ) )
                {
                    // A file's parent is its own folder: the same volume and directory, with name
                    // and signature cleared.
                    return new FilePathInfo
                    {
                        Volume = Volume,
                        Directory = Directory,
                        Name = string.Empty,
                        Signature = string.Empty,
                    };
                }

                // a folder path
                if ( Directory != GuiPath.DirectorySeparatorChar.ToString() )
                {
                    IList<string> directories;

                    // If the directory cannot be parsed there is no parent to build, so Empty is
                    // returned.
                    if ( !GuiPath.TryParseDirectories( Directory, out directories ) ) return Empty;

                    var parentDirectory = new StringBuilder( GuiPath.DirectorySeparatorChar.ToString() );
                    // Rebuilds the directory from the separator and every segment but the last,
                    // each followed by a separator. For parsed segments a and b the parent
                    // directory is the separator, a, then a separator, so b is dropped.
                    for ( var i = 0; i < directories.Count - 1; ++i )
                    {
                        parentDirectory.Append ( directories[i] );
                        parentDirectory.Append ( GuiPath.DirectorySeparatorChar );
                    }
                    return new FilePathInfo
                    {
                        Volume = Volume,
                        Directory = parentDirectory.ToString(),
                        Name = string.Empty,
                        Signature = string.Empty,
                    };
                }

                // The root directory, a lone separator, has no parent.
                return Empty;
            }
        }

        public string FolderName
        {
            get
            {
                string folderName = null;
                IList<string> directories;
                if ( !GuiPath.TryParseDirectories( Directory, out directories ) )
                {
                    folderName = string.Empty;
                }

                // The last directory segment names the folder. At the root there is none, so the
                // volume name is used instead, and the "Ics_charts:" volume is reported under the
                // "BelreVo:" name.
                folderName = directories.LastOrDefault();
                if ( string.IsNullOrEmpty( folderName ) )
                {
                    folderName = Volume;
                }
                if ( string.Equals( "Ics_charts:", folderName, StringComparison.OrdinalIgnoreCase ) )
                {
                    folderName = "BelreVo:";
                }

                return folderName;
            }
        }

        public bool IsFolder()
        {
            // Only the name decides: a path with an empty or null name counts as a folder,
            // whatever its directory holds.
            return string.IsNullOrEmpty( Name );
        }

        public static bool IsPathEmpty ( FilePathInfo path )
        {
            // Compares against Empty, whose fields are empty strings, so a default-constructed
            // value with null fields is not reported as empty.
            return path.Equals ( Empty );
        }

        public static bool IsFilePathWritable( FilePathInfo fileInfo )
        {
            if ( fileInfo.Volume.StartsWith( "Ics_charts:", StringComparison.OrdinalIgnoreCase ) )
                return false;

            if ( fileInfo.Volume.StartsWith( "BelreVo:", StringComparison.OrdinalIgnoreCase ) )
                return false;

            return true;
        }

        public static bool IsSameRoot ( string volume1, string volume2 )
        {
            // normalized volume name so that they can be compared 
            if ( String.Equals( volume1, "BelreVo:", StringComparison.OrdinalIgnoreCase ) )
                volume1 = "Ics_charts:";

            if ( String.Equals( volume2, "BelreVo:", StringComparison.OrdinalIgnoreCase ) )
                volume2 = "Ics_charts:";

            return string.Equals ( volume1, volume2, StringComparison.OrdinalIgnoreCase );
        }

        public static bool IsSubPath( FilePathInfo parent, FilePathInfo child )
        {
            if ( !parent.IsFolder () )
                return false;

            if ( !IsSameRoot( parent.Volume, child.Volume ) )
                return false;

            // A null or empty directory is read as the root "/" on either side, so a folder at the
            // volume root contains every child directory that begins with "/".
            string childDirectory =  string.IsNullOrEmpty( child.Directory ) ? "/" : child.Directory;
            string parentDirectory = string.IsNullOrEmpty( parent.Directory )? "/" : parent.Directory;
            if ( String.Equals( childDirectory, parentDirectory, StringComparison.OrdinalIgnoreCase ) )
                return true;  // equal is also considered as subpath

            // Otherwise the child is inside when its directory starts with the parent's, ignoring
            // case; parent "/a/" and child "/a/b/" give true.
            return childDirectory.StartsWith( parentDirectory, StringComparison.OrdinalIgnoreCase );
        }

        public static FilePathInfo Empty => _empty;
        private static FilePathInfo _empty = new FilePathInfo { Volume = string.Empty, Directory = string.Empty, Name = string.Empty, Signature = string.Empty };
        #endregion

        #region Object Model

        private string CreateString(bool includeSignature)
        {
            // Parts are joined with nothing in between; volume "C:", directory "/a/" and name "x"
            // give "C:/a/x".
            var sb = Volume + Directory + Name;

            if (includeSignature)
            {
                sb += Signature;
            }

            return sb;
        }

        public string ToStringWithSignature()
        {
            return CreateString(true);
        }
        
        public override string ToString()
        {
            var sb = CreateString(false);

            Contract.Ensures( sb != null );
            return sb;
        }

        public string GetDisplayString()
        {
            var stringBuilder = new StringBuilder();

            // Volume checks here are ordinal and case-sensitive, unlike the helpers above. The
            // new-chart volume shows a fixed label with no directory, and the name is appended in
            // every branch.
            if ( Volume.Equals ( "Ics_charts:", StringComparison.Ordinal ) )
            {
                stringBuilder.Append ( "BelreVo:" ).Append ( Directory );
            }
            else if ( Volume.Equals ( "*NEW_CHART:", StringComparison.Ordinal ) )
            {
                stringBuilder.Append( "NEW CHART:" );
            }
            else
            {
                stringBuilder.Append ( Volume ).Append ( Directory );
            }

            stringBuilder.Append( Name );

            return stringBuilder.ToString();
        }

        public static FilePathInfo RemoveSignatureFromName( FilePathInfo path, string signature )
        {
            // The suffix match ignores case. For name "reportXYZ" and signature "xyz" the result
            // has name "report" and signature "XYZ" through the upper-casing setter. A name
            // without the suffix comes back unchanged, with its old signature.
            if ( path.Name.EndsWith( signature, StringComparison.OrdinalIgnoreCase ) )
            {
                return new FilePathInfo
                {
                    Volume = path.Volume,
                    Directory = path.Directory,
                    Signature = signature,
                    Name = path.Name.Substring( 0, path.Name.Length - signature.Length ),
                };
            }
            return path;
        }

        #region Hash

        public override bool Equals(object other)
        {
            if (other == null) return false;
            if (ReferenceEquals(this, other)) return true;
            if (GetType() != other.GetType()) return false;
            return Equals((FilePathInfo)other);
        }

        public override int GetHashCode()
        {
            // Digests the UTF-8 bytes of the four concatenated fields with FnvMessageDigest and
            // reads an int from the start of its 32-bit result, so it follows the same fields
            // Equals compares.
            var hash = new FnvMessageDigest();
            hash.DoFinal(Encoding.UTF8.GetBytes(Volume + Directory + Name + Signature));
            return BitConverter.ToInt32(hash.Get32BitHash(), 0);
        }

        #endregion

        public static bool operator ==(FilePathInfo lhs, FilePathInfo rhs)
        {
            return lhs.Equals(rhs);
        }

        public static bool operator !=(FilePathInfo lhs, FilePathInfo rhs)
        {
            return !(lhs == rhs);
        }

        public bool Equals(FilePathInfo other)
        {
            // The == operator on strings is ordinal, so Volume, Directory and Name that differ
            // only by case are unequal here, even though the path helpers ignore case.
            return Volume == other.Volume
                && Directory == other.Directory
                && Name == other.Name
                && Signature == other.Signature;
        }


        #endregion
    }
}
