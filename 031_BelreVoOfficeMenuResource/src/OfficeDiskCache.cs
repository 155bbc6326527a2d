/*
 * Keeps one resource's cached copy as two files, LATEST_<name> and LATEST_<name>_HASHVALUE, in
 * Constants.OfficeDiskCacheDir combined with a subdirectory, with all access through
 * OfflineAppStorageHelper. The copy counts as present only when both files exist, and DeleteCache
 * removes both. Hashes are lowercase MD5 hex. The action-map variant hashes the text with
 * all-digit ExpiresIn and WarnIn attributes removed, so changes confined to those values do not
 * count as modifications.
 */
using System.IO;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;


namespace BelreVo.Office.MenuResource
{
    internal abstract class OfficeDiskCache
    {
        private string _cacheFileName;
        private string _hashValueFileName;

        private const string CACHE_FILE_PREFIX = "LATEST_";
        private const string HASHVALUE_FILE_POSTFIX = "_HASHVALUE";

        readonly string _cacheDir;

        readonly OfflineAppStorageHelper _offlineAppStorageHelper;

        protected OfficeDiskCache(string resourceName, string subDir)
        {
            // Ctor inits setting
            _cacheDir = Path.Combine(Constants.OfficeDiskCacheDir, subDir);
            _offlineAppStorageHelper = new OfflineAppStorageHelper(_cacheDir);
            _cacheFileName = CACHE_FILE_PREFIX + resourceName;
            _hashValueFileName = CACHE_FILE_PREFIX + resourceName + HASHVALUE_FILE_POSTFIX;
        }

        public bool ReadFile(out string content)
        {
            return _offlineAppStorageHelper.TryReadFile(_cacheFileName, out content);
        }

        public bool ReadHash(out string hashVal)
        {
            return _offlineAppStorageHelper.TryReadFile(_hashValueFileName, out hashVal);
        }

        public bool WriteFile(string content)
        {
            return _offlineAppStorageHelper.TryWriteFile(_cacheFileName, content);
        }

        public bool WriteHash(string hashVal)
        {
            return _offlineAppStorageHelper.TryWriteFile(_hashValueFileName, hashVal);
        }

        public void DeleteCache()
        {
            _offlineAppStorageHelper.DeleteFile(_cacheFileName);
            _offlineAppStorageHelper.DeleteFile(_hashValueFileName);
        }

        public bool CacheExists()
        {
            // Both files are required, because ReadCache reads the content file while
            // UpdateValidCache compares against the hash file.
            return _offlineAppStorageHelper.FileExists(_cacheFileName) && _offlineAppStorageHelper.FileExists(_hashValueFileName);
        }

        public virtual string CalculateHash(string input)
        {
            using (MD5 md5Hash = MD5.Create())
            {
                byte[] data = md5Hash.ComputeHash(Encoding.UTF8.GetBytes(input));
                var sBuilder = new StringBuilder();

                for (int i = 0; i < data.Length; i++)
                {
                    // Each byte becomes two lowercase hex digits, giving a 32-character string for
                    // the 16-byte MD5 digest.
                    sBuilder.Append(data[i].ToString("x2"));
                }

                return sBuilder.ToString();
            }
        }

    }

    internal class OfficeRibbonCache : OfficeDiskCache
    {
        public OfficeRibbonCache(string resourceName, string subDir) : base(resourceName, subDir)
        {
            
        }
    }

    internal class OfficeActionMapCache : OfficeDiskCache
    {
        public OfficeActionMapCache(string resourceName, string subDir) : base(resourceName, subDir)
        {
            
        }

        public override string CalculateHash(string input)
        {
            // Only all-digit quoted values match: ExpiresIn="1234" is removed along with its name,
            // while a value containing a dot or a sign stays in the hashed text.
            var reg = new Regex("ExpiresIn=\"\\d+\"|WarnIn=\"\\d+\"");
            string input2 = reg.Replace(input, "");
            return base.CalculateHash(input2);
        }
    }
}
