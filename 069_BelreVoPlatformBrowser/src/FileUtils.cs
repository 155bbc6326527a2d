/*
 * Static helpers for files: create a directory and report the result, get an extension without its
 * dot, and find a file name that is not yet taken by adding a counter.
 */
using System;
using System.IO;

namespace BelreVo.Platform.Browser
{
	public class FileUtils
	{
		/// <summary>
		/// Returns false for null or when creation fails, and shows an error box on failure.
		/// Returns true when the directory already exists or was created.
		/// </summary>
		public static bool CreateDirectory(string dir)
		{
			if (dir == null)
			{
				return false;
			}

			if (!Directory.Exists(dir))
			{
				// The directroy does not exist, so create it
				try
				{
					Directory.CreateDirectory(dir);
				}
				catch (Exception ex)
				{
                    System.Windows.MessageBox.Show("An error has occurred trying to create a directory: " + ex.Message,
                        "BelreVo RT", 
                        System.Windows.MessageBoxButton.OK, 
                        System.Windows.MessageBoxImage.Error);

					return false;
				}
			}
			return true;
		}


        /// <summary>
        /// 260 is the classic Windows MAX_PATH limit.
        /// </summary>
        public const int MAX_PATH_LENGTH = 260;

        /// <summary>
        /// "report.PDF" gives "PDF". A name with no extension gives an empty string, and null stays
        /// null.
        /// </summary>
        public static string GetFileExtension(string fileName)
        {
            string extension = Path.GetExtension(fileName);
            if (!string.IsNullOrEmpty(extension))
            {
                extension = extension.Substring(1); // strip the '.'
            }
            return extension;
        }

        /// <summary>
        /// If "C:\d\a.txt" exists, this tries "C:\d\a (1).txt", then "C:\d\a (2).txt", and so on,
        /// and returns the first that does not exist. The counter always restarts at 1, so an
        /// existing "a (1).txt" leads to "a (1) (1).txt".
        /// </summary>
        public static string GetUniqueFileName(string fullPath)
        {
            if (!File.Exists(fullPath))
            {
                return fullPath;
            }

            string extension = Path.GetExtension(fullPath);
            string filePathWithoutExtension = Path.Combine(
                Path.GetDirectoryName(fullPath),
                Path.GetFileNameWithoutExtension(fullPath)
            );
            
            string result = fullPath;
            int iNumber = 1;
            while (File.Exists(result))
            {
                result = String.Format("{0} ({1}){2}", filePathWithoutExtension, iNumber++, extension);
            }

            return result;
        }
	}
}
