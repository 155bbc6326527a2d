using System;
using BelreVo.Utilities.Atlas;

namespace BelreVo.Office.MenuResource
{
    /// <summary>
    /// Wraps offline app storage so read, write, existence and delete failures are logged and
    /// turned into false or a no-op instead of propagating to menu code.
    /// </summary>
    public class OfflineAppStorageHelper
    {
        private readonly OfflineAppStorage _offlineAppStorage;

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="path"></param>
        public OfflineAppStorageHelper(string path)
        {
            _offlineAppStorage = new OfflineAppStorage(path);
        }

        /// <summary>
        /// Try reading the content of specified file into the string
        /// </summary>
        /// <param name="fileName"></param>
        /// <param name="content"></param>
        /// <returns></returns>
        public bool TryReadFile(string fileName, out string content)
        {
            // Set before the try so the out parameter is null whenever false is returned,
            // including on exceptions.
            content = null;
            try
            {
                content = _offlineAppStorage.ReadFile(fileName);
                // A null read counts as failure, so callers can trust content is non-null whenever
                // true is returned.
                return content != null;
            }
            catch (Exception ex)
            {
                Log.Error(string.Format("Failed to read file {0}", fileName), ex);
                return false;
            }
        }

        /// <summary>
        /// Try writing the content of specified string to the file
        /// </summary>
        /// <param name="fileName"></param>
        /// <param name="content"></param>
        /// <returns></returns>
        public bool TryWriteFile(string fileName, string content)
        {
            try
            {
                _offlineAppStorage.WriteFile(fileName, content);
                return true;
            }
            catch (Exception ex)
            {
                Log.Error(string.Format("Failed to write file {0}", fileName), ex);
                return false;
            }
        }

        /// <summary>
        /// Check whether specified file is existing
        /// </summary>
        /// <param name="fileName"></param>
        /// <returns></returns>
        public bool FileExists(string fileName)
        {
            try
            {
                return _offlineAppStorage.FileExists(fileName);
            }
            catch (Exception ex)
            {
                // Any exception while checking is treated as "not existing", so callers may go on
                // to recreate a file that is really there.
                Log.Error(string.Format("Failed to check the existence of file {0}, regard it as not existing ", fileName), ex);
                return false;
            }
        }

        /// <summary>
        /// Delete the specified file
        /// </summary>
        /// <param name="fileName"></param>
        public void DeleteFile(string fileName)
        {
            try
            {
                // Delete failures are only logged; callers get no signal that the file may still
                // exist.
                _offlineAppStorage.DeleteFile(fileName);
            }
            catch (Exception ex)
            {
                Log.Error(string.Format("Failed to delete file {0}", fileName), ex);
            }
        }
    }
}
