using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;

namespace BelreVo.Platform.Application.ICS.IO
{
    /// <summary>
    /// Provides utilities for translating a BelreVo GUI file path into components to be consumed by an API.
    /// </summary>
    public static class GuiPath
    {
        /// <summary>
        /// The <see cref="char"/> separating directories in a GUI file path.
        /// </summary>
        public static readonly char DirectorySeparatorChar = '/';
        /// <summary>
        /// The <see cref="char"/> separating the volume from the path in a GUI file path.
        /// </summary>
        public static readonly char VolumeSeparatorChar = ':';
        /// <summary>
        /// The <see cref="char"/> separating the signature from the name in a GUI file path.
        /// </summary>
        public static readonly char SignatureSeparatorChar = '.';

        /// <summary>
        /// The regular expression pattern to parse a workstation path in GUI format.
        /// </summary>
        /// <remarks>
        /// The regular expression pattern within is invariant to the value of the input and output parameters.
        /// Unless an API is expecting a custom format, it is preferred to use methods returning a <see cref="FilePathInfo"/> object.
        /// </remarks>
        private static readonly string _filePathRegexPattern = GetFilePathRegexPattern();

        /// <summary>
        /// Attempts to parse a workstation path directories in GUI format.
        /// </summary>
        public static bool TryParseDirectories(string directory, out IList<string> dirs)
        {
            // Set before any early return so callers always get a non-null list, even when parsing
            // fails.
            dirs = new List<string>();

            if (string.IsNullOrEmpty(directory))
            {
                return false;
            }

            // Split directories and volume
            var tDirs = directory.Split(new[] { DirectorySeparatorChar }, StringSplitOptions.RemoveEmptyEntries);

            // A path made only of separators, such as "///", splits into nothing and is treated as
            // unparseable.
            if (!tDirs.Any())
            {
                return false;
            }

            // The array from Split is returned as the list, so callers cannot add to it.
            dirs = tDirs;

            return true;
        }

        /// <summary>
        /// Gets the regular expression pattern to parse a workstation path in GUI format.
        /// </summary>
        /// <remarks>
        /// The regular expression pattern within is invariant to the value of the input and output parameters.
        /// Unless an API is expecting a custom format, it is preferred to use methods returning a <see cref="FilePathInfo"/> object.
        /// </remarks>
        private static string GetFilePathRegexPattern()
        {
            // Represents a character that is not a colon (:), a forwardslash (/), a period (.) or a space
            var namePattern = string.Format(
                "[^{0}{1}{2}\\s]",
                VolumeSeparatorChar.ToString(CultureInfo.InvariantCulture),
                DirectorySeparatorChar.ToString(CultureInfo.InvariantCulture),
                SignatureSeparatorChar.ToString(CultureInfo.InvariantCulture)
            );

            // Represents a character that is not a colon (:) or a forwardslash (/). Includes spaces.
            var directoryPattern = string.Format(
                "[^{0}{1}]",
                VolumeSeparatorChar.ToString(CultureInfo.InvariantCulture),
                DirectorySeparatorChar.ToString(CultureInfo.InvariantCulture)
            );

            // The period is escaped because it is a regex wildcard; the other separators sit
            // inside character classes, where they are literal.
            var escapedSignatureSeparatorChar = Regex.Escape(SignatureSeparatorChar.ToString(CultureInfo.InvariantCulture));

            // The signature after the period uses the same character set as a name, so it cannot
            // contain spaces, periods or separators.
            var signaturePattern = namePattern;

            // The directories group is only tried when a volume matched, so a path without
            // "Volume:" parses as a bare file name. The lazy filename group lets the signature
            // take the last period and what follows it, so "Personal:/a/b/report.xmlss" gives
            // volume "Personal:", directories "/a/b/", name "report" and signature ".xmlss".
            return string.Format(
                "^\\s*(?<volume>{0}+{1})?(?(volume)(?<directories>(?:{2}{3}+)*{4})|)?(?<filename>{5}+?)?(?(filename)(?<signature>{6}{7}*)|)?\\s*$",
                new object[]
                {
                    namePattern,                             // {0}  A string of name characters
                    VolumeSeparatorChar,                     // {1}  COLON
                    DirectorySeparatorChar,                  // {2}  FORWARDSLASH
                    namePattern,                             // {3}  A string of name characters
                    DirectorySeparatorChar,                  // {4}  FORWARDSLASH
                    directoryPattern,                        // {5}  String of directory characters that does not
                                                             //          end with a space or name separators
                    escapedSignatureSeparatorChar,           // {6}  PERIOD
                    signaturePattern                         // {7}  Signature pattern
                });
        }

        /// <summary>
        /// Attempts to parse a workstation file path in GUI format as a <see cref="FilePathInfo"/> without a signature.
        /// </summary>
        /// <remarks>
        /// If the file name exists and the input path is found to be missing a volume separator, then only the file name is parsed, a null string is returned
        /// for the directory path and the volume defaults to "Personal:".
        /// </remarks>
        [Obsolete("Use TryParseFilePathInfo(string guiFilePath, GuiPathStyle style, out FilePathInfo info) instead.")]
        [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
        public static bool TryParseFilePathInfo(string guiFilePath, out FilePathInfo info)
        {
            return TryParseFilePathInfo(guiFilePath, GuiPathStyle.NoSignature, out info);
        }


        /// <summary>
        /// Attempts to parse a workstation file path in GUI format as a <see cref="FilePathInfo"/>.
        /// </summary>
        /// <param name="guiFilePath">The path to parse.</param>
        /// <param name="style">The type of path to parse. If this file path is a document path then <see cref="GuiPathStyle"/> should be <see cref="GuiPathStyle.NoSignature"/>.
        /// If this path is a file that requires a signature in order to be opened, then it should be
        /// <see cref="GuiPathStyle.WithSignature"/>.</param>
        /// <param name="info">An instance of <see cref="FilePathInfo"/> on success, otherwise null.</param>
        /// <returns>Returns true on success, otherwise false.</returns>
        /// <remarks>
        /// If the file name exists and the input path is found to be missing a volume separator, then only the file name is parsed, a null string is returned
        /// for the directory path and the volume defaults to "Personal:".
        /// </remarks>
        public static bool TryParseFilePathInfo(string guiFilePath, GuiPathStyle style, out FilePathInfo info)
        {
            // Assigned up front so every failing return leaves info as Empty, never uninitialized.
            info = FilePathInfo.Empty;

            if (string.IsNullOrEmpty(guiFilePath))
            {
                return false;
            }

            Match fileMatch = Regex.Match(guiFilePath, _filePathRegexPattern);

            if (!fileMatch.Success)
            {
                return false;
            }

            Group volumeMatch = fileMatch.Groups["volume"];
            Group directoryMatch = fileMatch.Groups["directories"];
            Group fileMatch2 = fileMatch.Groups["filename"];
            Group signatureMatch = fileMatch.Groups["signature"];

            // A match of only whitespace succeeds in the regex, because every group is optional,
            // and is rejected here.
            if (!volumeMatch.Success && !directoryMatch.Success && !fileMatch2.Success)
            {
                return false;
            }

            // In WithSignature style a path with no ".ext" fails rather than returning an empty
            // signature.
            if (GuiPathStyle.WithSignature == style && !signatureMatch.Success)
            {
                return false;
            }

            string volume = volumeMatch.Value;
            if (string.Empty == volume)
            {
                // A missing volume defaults to the personal volume; the match value is empty, not
                // null, when the group failed.
                volume = "Personal:";
            }
            else
            {
                // Convert from FDS to Client amp
                if ("BelreVo:".Equals(volume, StringComparison.OrdinalIgnoreCase))
                {
                    // The "BelreVo:" volume is mapped to "Ics_charts:", ignoring case, so both
                    // spellings address the same client volume.
                    volume = "Ics_charts:";
                }
            }

            string dir = directoryMatch.Value;
            // An empty directory means the root, so Directory is never empty after a successful
            // parse.
            if (string.IsNullOrEmpty(dir))
            {
                // Done like this in case we ever decide to define something other than a single forward slash as our root directory.
                dir = DirectorySeparatorChar.ToString(CultureInfo.InvariantCulture);
            }

            string name = fileMatch2.Value;
            string signature = signatureMatch.Value;

            // If the user is requesting a file with no signature fold the signature into the name
            if (GuiPathStyle.NoSignature == style)
            {
                // In NoSignature style "report.xmlss" keeps Name "report.xmlss" and an empty
                // Signature, so callers see the full document name.
                name = name + signature;
                signature = string.Empty;
            }
            info = new FilePathInfo()
            {
                Volume = volume,
                Directory = dir,
                Name = name,
                Signature = signature
            };

            return true;
        }

        /// <summary>
        /// Attempts to parse a workstation file path in GUI format to a <see cref="FilePathInfo"/> object using a separated GUI directory
        /// and workstation signature path.
        /// </summary>
        /// <remarks>
        /// First attempts to parse the directory in GUI format. If that succeeds, the workstation signature is assigned the value of the method
        /// parameter <paramref name="signature"/> if the workstation information in the GUI path doesn't already define a signature.
        /// </remarks>
        public static bool TryParseFilePathInfo(string directory, string signature, out FilePathInfo info)
        {
            info = FilePathInfo.Empty;

            // The path is parsed in NoSignature style, so any extension stays in Name and the
            // parameter below sets the only signature.
            if (!TryParseFilePathInfo(directory, GuiPathStyle.NoSignature, out info))
            {
                return false;
            }

            // This replaces the signature outright, including with null or empty.
            info.Signature = signature;

            // A signature without a name, as with "Personal:/dir/", is not a valid file, so the
            // result is reset to Empty.
            if (string.IsNullOrEmpty(info.Name) && !string.IsNullOrEmpty(info.Signature))
            {
                info = FilePathInfo.Empty;
                return false;
            }

            return true;
        }

        /// <summary>
        /// The volume rewrites change only the local copies if FilePathInfo is a struct; all four
        /// parts compare ignoring case, after the same "BelreVo:" to "Ics_charts:" mapping that
        /// parsing applies.
        /// </summary>
        public static bool IsPathEquivalent(FilePathInfo left, FilePathInfo right)
        {
            if (string.Equals(left.Volume, "BelreVo:", StringComparison.OrdinalIgnoreCase))
            {
                left.Volume = "Ics_charts:";
            }

            if (string.Equals(right.Volume, "BelreVo:", StringComparison.OrdinalIgnoreCase))
            {
                right.Volume = "Ics_charts:";
            }

            if (!string.Equals(left.Volume, right.Volume, StringComparison.OrdinalIgnoreCase))
            {
                return false;
            }

            if (!string.Equals(left.Directory, right.Directory, StringComparison.OrdinalIgnoreCase))
            {
                return false;
            }

            if (!string.Equals(left.Signature, right.Signature, StringComparison.OrdinalIgnoreCase))
            {
                return false;
            }

            return string.Equals(left.Name, right.Name, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Indicates whether or not a path is in the BelreVo or Ics_charts directory as defined by GuiFilePath.
        /// </summary>
        /// <returns>True if the file is in the BelreVo or Ics_charts directory, else false.</returns>
        public static bool IsInBelreVoOrIcsChartsDirectory(FilePathInfo info)
        {
            // Both spellings are checked because a FilePathInfo built by hand may still carry
            // "BelreVo:" rather than the mapped name.
            return string.Equals(info.Volume, "BelreVo:", StringComparison.OrdinalIgnoreCase)
                || string.Equals(info.Volume, "Ics_charts:", StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Indicates whether or not a path is at the root of the volume as defined by GuiFilePath.
        /// </summary>
        /// <param name="path">The file path.</param>
        /// <remarks>
        /// GuiPath only allows for directory structures with one root directory on each volume.  Therefore IsAtRootOfVolume 
        /// returns true if the directory string is equal to "/" or empty.
        /// </remarks>
        public static bool IsAtRootOfVolume(FilePathInfo path)
        {
            // Directory must not be null here, since Equals is called on it before the null check
            // runs.
            return path.Directory.Equals(DirectorySeparatorChar.ToString(CultureInfo.InvariantCulture)) ||
                string.IsNullOrEmpty(path.Directory);
        }
    }
}
