using System;
using System.Diagnostics.Contracts;
using System.Globalization;
using System.IO;
using System.Text;
using BelreVo.Platform.Application.ICS.General.FetcherCache.TickerMetadata;
using BelreVo.Platform.Application.ICS.General.Utilities;
using BelreVo.Platform.Application.ICS.IO;

namespace BelreVo.Platform.Application.ICS.Exporting
{
    /// <summary>
    /// Provides helper methods for exporting.
    /// </summary>
    public static class Utils
    {
        /// <summary>
        /// A container providing arguments that are used as part of a general container for the
        /// general <see cref="Utils.GenerateFileName"/> method.
        /// </summary>
        public class GenerateFileNameArgs
        {
            /// <summary>
            /// Gets or sets the output file path.
            /// </summary>
            public string OutputFilePath { get; set; }

            /// <summary>
            /// Gets or sets the ticker.
            /// </summary>
            public string Ticker { get; set; }

            /// <summary>
            /// Gets or sets the chart GUI file path.
            /// </summary>
            public FilePathInfo ChartGuiFilePath { get; set; }

            /// <summary>
            /// Gets or sets the charter list GUI file path.
            /// </summary>
            public FilePathInfo ChartlistGuiFilePath { get; set; }

            /// <summary>
            /// Gets or sets the page number.
            /// </summary>
            public int PageNumber { get; set; }
        }

        /// <summary>
        /// Represents the results of the split output file path.
        /// </summary>
        public class SplitOutputFilePathResult : IEquatable<SplitOutputFilePathResult>
        {
            /// <summary>
            /// Represents an empty <see cref="SplitOutputFilePathResult"/>
            /// </summary>
            public static readonly SplitOutputFilePathResult Empty =
                new SplitOutputFilePathResult(string.Empty, string.Empty, string.Empty);

            /// <summary>
            /// Computed once in the constructor; the properties have private setters, so the hash
            /// stays in step with Equals.
            /// </summary>
            private readonly int _hashCode;

            /// <summary>
            /// Initializes a new instance of the <see cref="SplitOutputFilePathResult" /> struct.
            /// </summary>
            /// <param name="dirPath">The directory path.</param>
            /// <param name="fileName">Name of the file.</param>
            /// <param name="ext">The ext.</param>
            /// <exception cref="System.ArgumentNullException">
            /// dirPath
            /// or
            /// fileName
            /// or
            /// ext
            /// </exception>
            /// <exception cref="ArgumentNullException">
            /// <paramref name="dirPath" /> is null.
            /// </exception>
            /// <exception cref="ArgumentNullException">
            /// <paramref name="fileName" /> is null.
            /// </exception>
            /// <exception cref="ArgumentNullException">
            /// <paramref name="ext" /> is null.
            /// </exception>
            public SplitOutputFilePathResult(string dirPath, string fileName, string ext)
            {
                if (dirPath == null)
                {
                    throw new ArgumentNullException("dirPath");
                }

                if (fileName == null)
                {
                    throw new ArgumentNullException("fileName");
                }

                if (ext == null)
                {
                    throw new ArgumentNullException("ext");
                }

                DirectoryPath = dirPath;
                FileName = fileName;
                Extension = ext;

                // Required since this type can be used in hashed collections abd must have
                // equivalent hash codes for objects that are equivalent, despite being different
                // instances occupying different memory locations.

                byte[] bytes =
                    Encoding.UTF8.GetBytes(DirectoryPath + FileName + Extension);
                // Hashes the joined string, so different splits that join to the same text share a
                // hash, though Equals still tells them apart.
                _hashCode =
                    FnvMessageDigest.Create32BitHash(bytes);
            }

            /// <summary>
            /// Gets the directory path.
            /// </summary>
            /// <value>The directory path.</value>
            public string DirectoryPath { get; private set; }

            /// <summary>
            /// Gets the name of the file.
            /// </summary>
            /// <value>The name of the file.</value>
            public string FileName { get; private set; }

            /// <summary>
            /// Gets the extension.
            /// </summary>
            /// <value>The extension.</value>
            public string Extension { get; private set; }

            /// <summary>
            /// Determines whether the specified <see cref="object"/> is equal to this instance.
            /// </summary>
            /// <param name="obj">The <see cref="object"/> to compare with this instance.</param>
            /// <returns>
            /// <c>true</c> if the specified <see cref="object"/> is equal to this instance;
            /// otherwise, <c>false</c>.
            /// </returns>
            public override bool Equals(object obj)
            {
                if (obj == null)
                {
                    return false;
                }

                if (ReferenceEquals(this, obj))
                {
                    return true;
                }

                if (GetType() != obj.GetType())
                {
                    return false;
                }

                return Equals((SplitOutputFilePathResult)obj);
            }

            /// <summary>
            /// Returns a hash code for this instance.
            /// </summary>
            /// <returns>
            /// A hash code for this instance, suitable for use in hashing algorithms and data structures like a hash table.
            /// </returns>
            public override int GetHashCode()
            {
                return _hashCode;
            }

            /// <summary>
            /// Returns a <see cref="string" /> that represents this instance.
            /// </summary>
            /// <returns>A <see cref="string" /> that represents this instance.</returns>
            public override string ToString()
            {
                Contract.Ensures(Contract.Result<string>() != null);
                return this.DirectoryPath + FileName + Extension;
            }

            /// <summary>
            /// Indicates whether the current object is equal to another object of the same type.
            /// </summary>
            /// <param name="other">An object to compare with this object.</param>
            /// <returns>true if the current object is equal to the <paramref name="other"/> parameter; otherwise, false.</returns>
            public bool Equals(SplitOutputFilePathResult other)
            {
                if (other == null)
                {
                    return false;
                }

                if (ReferenceEquals(this, other))
                {
                    return true;
                }

                // Ordinal, case-sensitive comparison of each part separately.
                return DirectoryPath == other.DirectoryPath
                       && FileName == other.FileName
                       && Extension == other.Extension;
            }
        }

        /// <summary>
        /// Generates the file name used to store file for batch export.
        /// </summary>
        /// <param name="args">
        /// The arguments that detail the specifics used to build the name of the file being
        /// generated.
        /// </param>
        /// <param name="cache">
        /// Caches the metadata of a ticker.
        /// </param>
        /// <returns>
        /// Returns the file name specified in the <paramref name="args"/> instance.
        /// </returns>
        public static string GenerateFileName(GenerateFileNameArgs args, TickerMetadataCache cache)
        {
            Contract.Requires(args != null);
            Contract.Requires(cache != null);
            var splitResult = SplitOutputFilePath(args.OutputFilePath);

            // Generate the new file name for chart...

            if (SplitOutputFilePathResult.Empty.Equals(splitResult))
            {
                // A blank output path gives an empty name, which the callers then treat as an
                // invalid file path.
                return string.Empty;
            }

            string id = args.Ticker;
            string chart = args.ChartGuiFilePath.Name;
            string dirPath = splitResult.DirectoryPath;
            string fileName = splitResult.FileName;
            string ext = splitResult.Extension;
            var newDirPath = new StringBuilder(dirPath);
            var newFileName = new StringBuilder(fileName);

            // Only get the company name if we need it...
            bool needsCompanyName = false;
            // The company is looked up only when the template uses it, which avoids an unneeded
            // cache lookup.
            if (fileName.IndexOf("<CONAME>") != -1)
            {
                needsCompanyName = true;
            }

            // Only <ID> is replaced in the directory; any other placeholder in the directory is
            // left as it is.
            newDirPath.Replace("<ID>", id);
            newFileName.Replace("<NONUM>", string.Empty);
            newFileName.Replace("<ID>", id);
            if (needsCompanyName)
            {
                // NOTICKER maps to NONE without a lookup; any other ticker is looked up in the
                // cache.
                string company = "NONE";
                if (id != "NOTICKER")
                {
                    company = cache.GetMetadata(id).CompanyName;
                }

                newFileName.Replace("<CONAME>", company);
            }

            // Replacement runs in this order on the built text, so a value that itself contains a
            // later placeholder is expanded again.
            newFileName.Replace("<CHARTNAME>", chart);
            newFileName.Replace("<CHARTLISTNAME>", args.ChartlistGuiFilePath.Name);

            // Normalize the date as something OS shell friendly...

            newFileName.Replace("<DATE>", DateTime.Today.ToString("yyyyMMdd"));
            // Invariant culture keeps page numbers free of culture-specific digits or separators
            // in file names.
            newFileName.Replace("<PAGENUM>", args.PageNumber.ToString(CultureInfo.InvariantCulture));
            return newDirPath.ToString() + newFileName + ext;
        }

        /// <summary>
        /// Splits the output file path into 3 parts, 1) the directory path (with a trailing '\'),
        /// the file name itself, and the file extension.
        /// </summary>
        /// <param name="outputFilePath">
        /// A file path.  There is no guarantee that the file referenced by this path exists on
        /// disk, or that the path itself corresponds to a valid directory or is in fact a file.
        /// </param>
        /// <returns>
        /// Returns an instance of a <see cref="SplitOutputFilePathResult"/> object that corresponds
        /// to the breakdown of the elements of the file path.  If the path is invalid in any way,
        /// returns <see cref="SplitOutputFilePathResult.Empty"/>.
        /// </returns>
        /// <exception cref="ArgumentNullException">
        /// <paramref name="outputFilePath"/> is null.
        /// </exception>
        public static SplitOutputFilePathResult SplitOutputFilePath(string outputFilePath)
        {
            if (outputFilePath == null)
            {
                throw new ArgumentNullException("outputFilePath");
            }

            // The path is trimmed before it is split, so surrounding whitespace never reaches the
            // name or extension.
            var result = outputFilePath.Trim();
            if (string.IsNullOrEmpty(result))
            {
                return SplitOutputFilePathResult.Empty;
            }

            string drive = "";
            string dir = "";
            string name = "";
            string ext = "";
            int upperIndex = result.Length - 1;
            int lowerIndex = 0;
            int distance;

            // A volume prefix such as "C:\" becomes the drive part, and the directory is read
            // after it.
            if ((distance = result.IndexOf(
                    string.Concat(Path.VolumeSeparatorChar, Path.DirectorySeparatorChar),
                    StringComparison.OrdinalIgnoreCase)) >= 0)
            {
                lowerIndex = Math.Min(distance + 2, upperIndex);
                drive = result.Substring(0, lowerIndex);
            }

            int startIndex = lowerIndex;
            distance = result.LastIndexOf(Path.DirectorySeparatorChar);
            if (distance >= 0)
            {
                // Min against the last index means a trailing separator puts the name start on the
                // separator itself.
                startIndex = Math.Min(distance + 1, upperIndex);
            }

            // The extension is found from the last dot anywhere in the path, even one inside a
            // directory name. For example "C:\out\<ID>.pdf" splits into "C:\out\", "<ID>" and
            // ".pdf".
            distance = result.LastIndexOf('.');
            if (distance >= 0)
            {
                ext = result.Substring(distance);
            }
            else
            {
                distance = result.Length;
            }

            // Math.Max keeps the lengths from going negative when a dot comes before the last
            // separator.
            dir = result.Substring(lowerIndex, Math.Max(0, startIndex - lowerIndex));
            name = result.Substring(startIndex, Math.Max(0, distance - startIndex));
            return new SplitOutputFilePathResult(drive + dir, name, ext);
        }
    }
}
