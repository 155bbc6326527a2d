using System;
using System.IO;
using System.Text;
using System.Threading;
using System.Security.Cryptography;
using BelreVo.Interop.OnlineComponentsAPI;
using BelreVo.Interop.AtlasLogging;
using BelreVo.Interop.FDSSettingsDLL;

namespace BelreVo.Utilities.Atlas
{
    /// <summary>
    /// Storage drive for storing Atlas Application related files on the local drive that does not need
    /// any online access to the fdsapi to access
    /// 
    /// Directory location is BelreVo Dir like FDSError.txt \\BelreVo\\OfflineAppStorage\\.....
    /// 
    /// Each instance of the OfflineAppStorage will expect a relative path name to the OfflineAppStorage dir
    /// Examples: OfflineAppStorage("OfflineAppStorage")
    ///           OfflineAppStorage("Errors")
    ///           OfflineAppStorage("KnowledgeBase")
    /// This will create OfflineAppStorage\\Errors and OfflineAppStorage\\KnowledgeBase folders for usage
    /// 
    /// The object is thread safe and process safe and this mechanism run independent from FDSAPI etc.
    /// 
    /// This Object is used like followed:-
    /// 
    /// BelreVo.Utilities.Atlas.OfflineAppStorage objErrorStorage = new BelreVo.Utilities.Atlas.OfflineAppStorage("Errors");
    /// string base64Error = objErrorStorage.ReadFile("LastError.ser.enc");
    /// 
    /// </summary>
    public class OfflineAppStorage
    {
        private const string MutexPrefix = "MutexStorageDir_";
        private const string EncryptionPrefix = "FDSEncryptionVersion=";

        #region internal static values
        // Sub folder of the BelreVo data dir
        private const string OfflineAppStorageDir = "OfflineAppStorage";

        // FDSSettings Key for BelreVoDir
        private const string BelreVoDataDirSetting = "BelreVoDir";

        // AES encryption key
        private static readonly byte[] EncryptionKey = Encoding.ASCII.GetBytes("KEY_PLACEHOLDER_");
        private const int EncryptionBlockSize = 128;

        // AES Initialization Vector
        private static readonly byte[] EncryptionIv = Encoding.ASCII.GetBytes("IV_PLACEHOLDER__");
        private const int EncryptionTypeCfbRij = 3;
        private const CipherMode EncryptionCipherMode = CipherMode.CFB;
        private const PaddingMode EncryptionPaddingMode = PaddingMode.None;
        private const int EncryptionFeedbackSize = 8;

        // File output buffer size
        private const int FileOutputBufferSize = 2048; // 2K

        // offline error file storage may take a bit for 60KB file to save, spin the UI, setting to 500ms
        private const int MutexTimeOutInMs = 500;

        // BelreVo data directory
        private static readonly string BelreVoDirLocation = new FDSFileLocationsClass().getFileLocationsDirectory(BelreVoDataDirSetting);

        #endregion

        private readonly String _path;
        
        /// <summary>
        /// OfflineAppStorage Object to support offline storage for the App
        /// </summary>
        /// <param name="relativePath"></param>
        public OfflineAppStorage(String relativePath)
        {
            _path = Path.Combine(BelreVoDirLocation, OfflineAppStorageDir, relativePath);
        }

        /// <summary>
        /// Parses the version number in encryption prefix of a file
        /// </summary>
        /// <param name="contents"></param>
        /// <param name="versionNo"></param>
        /// <param name="offset"></param>
        /// <returns>true if file starts with a valid version number, false otherwise</returns>
        private static bool GetEncryptionVersion(byte[] contents, out int versionNo, out int offset)
        {
            versionNo = -1;
            offset = -1;

            //algorithm 1 - convert actual data to string until we find EOL, check if whats there is right for us
            // This code looks for the EOL, and then calculates up to the EOL for decrypt string
            // look for FDSEncryptionVersion version number
            if (contents.Length < EncryptionPrefix.Length)
            {
                return false;
            }

            string prefix = null;

            // read until you find the EOL
            for (int i = 1, stop = contents.Length; i < stop; ++i)
            {
                // 10 is the decimal number for ASCII '\n'
                if (10 == contents[i])
                {
                    prefix = new string(Encoding.UTF8.GetChars(contents, 0, i));
                    offset = i + 1;
                    break;
                }
            }

            if (string.IsNullOrEmpty(prefix))
            {
                return false;
            }

            // check if string prefix starts with the right string
            if (!prefix.StartsWith(EncryptionPrefix, StringComparison.InvariantCulture))
            {
                return false;
            }

            // parse the version number
            if (!int.TryParse(prefix.Substring(EncryptionPrefix.Length), out versionNo))
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Encrypt a string to byte array
        /// </summary>
        /// <param name="plainText"></param>
        /// <returns></returns>
        private static byte[] EncryptStringToBytes(string plainText)
        {
            // AES supports three key sizes: 128 bits, 192 bits, and 256 bits.
            // AES is an iterated block cipher that operates on 128-bit blocks of data.

            if (string.IsNullOrEmpty(plainText))
            {
                return null;
            }

            byte[] encrypted;

            // Create an RijndaelManaged object
            // with the specified key and IV.
            using (var aesAlg = new RijndaelManaged())
            {
                aesAlg.BlockSize = EncryptionBlockSize;
                aesAlg.Key = EncryptionKey;
                aesAlg.IV = EncryptionIv;
                aesAlg.Mode = EncryptionCipherMode;
                aesAlg.Padding = EncryptionPaddingMode;
                aesAlg.FeedbackSize = EncryptionFeedbackSize;


                // Create an encryptor to perform the stream transform.
                var encryptor = aesAlg.CreateEncryptor(aesAlg.Key, aesAlg.IV);

                // Create the streams used for encryption.
                using (var msEncrypt = new MemoryStream())
                {
                    using (var csEncrypt = new CryptoStream(msEncrypt, encryptor, CryptoStreamMode.Write))
                    {
                        using (var swEncrypt = new StreamWriter(csEncrypt, Encoding.UTF8))
                        {
                            //Write all data to the stream.
                            swEncrypt.Write(plainText);
                        }

                        encrypted = msEncrypt.ToArray();
                    }
                }
            }

            // Return the encrypted bytes from the memory stream.
            return encrypted;
        }

        /// <summary>
        /// Decrypt a string from bytes
        /// </summary>
        /// <param name="cipherText"></param>
        /// <param name="offset"></param>
        /// <returns></returns>
        private static string DecryptStringFromBytes(byte[] cipherText, int offset)
        {

            // Check arguments.
            if (cipherText == null || cipherText.Length == 0 || offset >= cipherText.Length)
            {
                return null;
            }


            // Declare the string used to hold the decrypted text.
            string plaintext = null;

            // Create an RijndaelManaged object
            // with the specified key and IV.
            using (var rijndael = new RijndaelManaged())
            {
                rijndael.BlockSize = EncryptionBlockSize;
                rijndael.Key = EncryptionKey;
                rijndael.IV = EncryptionIv;
                rijndael.Mode = EncryptionCipherMode;
                rijndael.Padding = EncryptionPaddingMode;
                rijndael.FeedbackSize = EncryptionFeedbackSize;

                // Create a decrytor to perform the stream transform.
                var decryptor = rijndael.CreateDecryptor();

                // original len
                var len = cipherText.Length - offset;

                // Create the streams used for decryption.
                using (var msDecrypt = new MemoryStream(cipherText, offset, len))
                {
                    using (var csDecrypt = new CryptoStream(msDecrypt, decryptor, CryptoStreamMode.Read))
                    {
                        using (var srDecrypt = new StreamReader(csDecrypt, Encoding.UTF8))
                        {

                            // Read the decrypted bytes from the decrypting stream
                            // and place them in a string.
                            plaintext = srDecrypt.ReadToEnd();
                        }
                    }
                }
            }

            return plaintext;
        }

        /// <summary>
        /// Builds the name of the mutex guarding the given file
        /// </summary>
        /// <param name="path"></param>
        /// <returns></returns>
        private static string GetMutexName(string path)
        {
            return MutexPrefix + Path.GetFileName(path);
        }

        /// <summary>
        /// Read file from the OfflineAppStorage Directory on local drive
        /// </summary>
        /// <param name="filename"></param>
        /// <returns></returns>
        public string ReadFile(string filename)
        {
            // Construct output filename
            var filePath = Path.Combine(_path, filename);

            using (var writeAccessFileMutex = new Mutex(false, GetMutexName(filePath)))
            {
                bool isAcquired = false;
                try
                {
                    try
                    {
                        // Wait MutexTimeOutInMs for the lock
                        isAcquired = writeAccessFileMutex.WaitOne(MutexTimeOutInMs);

                        if (!isAcquired)
                        {
                            throw new System.IO.IOException("Unable to lock mutex file for reading");
                        }
                    }
                    catch (AbandonedMutexException e)
                    {
                        Log.Warn("The mutex is abandoned by another thread by exiting without releaseing it.", e);
                        isAcquired = true;
                    }

                    if (!File.Exists(filePath))
                    {
                        return null;
                    }

                    // Read the entire file
                    byte[] contents = File.ReadAllBytes(filePath);
                    if (0 == contents.Length)
                    {
                        return null;
                    }

                    // look for FDSEncryptionVersion version number
                    int version;

                    // stores location after end of the line version
                    int offset;
                    if (!GetEncryptionVersion(contents, out version, out offset))
                    {
                        throw new IOException("Unsupported file format");
                    }

                    // Only one encryption supported i.e. Rijndael CFB
                    if (EncryptionTypeCfbRij != version)
                    {
                        throw new IOException("Unsupported Encryption Method");
                    }

                    // Decrypt the content after the prefix
                    return DecryptStringFromBytes(contents, offset);
                }
                finally
                {
                    if (isAcquired)
                    {
                        writeAccessFileMutex.ReleaseMutex();
                    }
                }
            }
        }

        /// <summary>
        /// Write content to a file
        /// </summary>
        /// <param name="filename">File name to be used</param>
        /// <param name="content">Content that needs to be written</param>
        /// <exception cref="System.IO.IOException">Disk is full etc</exception>
        /// <exception cref="System.UnauthorizedAccessException">User is not authorized to write to the file</exception>
        public void WriteFile(string filename, string content)
        {
            // Construct output filename
            var filePath = Path.Combine(_path, filename);

            using (var writeAccessFileMutex = new Mutex(false, GetMutexName(filePath)))
            {
                bool isAcquired = false;
                try
                {
                    try
                    {
                        // Wait MutexTimeOutInMs for the lock
                        isAcquired = writeAccessFileMutex.WaitOne(MutexTimeOutInMs);
                        if (!isAcquired)
                        {
                            throw new System.IO.IOException("Unable to lock mutex file for writing");
                        }
                    }
                    catch (AbandonedMutexException e)
                    {
                        Log.Warn("The mutex is abandoned by another thread by exiting without releaseing it.", e);
                        isAcquired = true;
                    }

                    // Create Dir(s) for desired structure, this is a no-op when directory exists
                    Directory.CreateDirectory(_path);


                    // Need to store the Encryption Version Num in the file
                    string encryptionPrefix = EncryptionPrefix + EncryptionTypeCfbRij.ToString() + "\n";

                    // convert this prefix to bytes
                    byte[] prefixBytes = Encoding.ASCII.GetBytes(encryptionPrefix);

                    // encrypt content and get bytes
                    byte[] encryptedContent = EncryptStringToBytes(content);

                    using (Stream output = File.Create(filePath))
                    {
                        // print the prefix
                        output.Write(prefixBytes, 0, prefixBytes.Length);

                        // write in chunks of FileOutputBufferSize bytes
                        int start = 0;
                        int remLen = encryptedContent?.Length ?? 0;
                        while (remLen >= FileOutputBufferSize)
                        {
                            output.Write(encryptedContent, start, FileOutputBufferSize);
                            start += FileOutputBufferSize;
                            remLen -= FileOutputBufferSize;
                        }

                        if (remLen > 0)
                        {
                            output.Write(encryptedContent, start, remLen);
                        }
                    }
                }
                finally
                {
                    if (isAcquired)
                    {
                        writeAccessFileMutex.ReleaseMutex();
                    }
                }
            }
        }

        /// <summary>
        /// Deletes the specified file
        /// </summary>
        /// <param name="filename"></param>
        public void DeleteFile(string filename)
        {
            // Construct output filename
            var filePath = Path.Combine(_path, filename);

            using (var writeAccessFileMutex = new Mutex(false, GetMutexName(filePath)))
            {
                bool isAcquired = false;
                try
                {
                    try
                    {
                        // Wait MutexTimeOutInMs for the lock
                        isAcquired = writeAccessFileMutex.WaitOne(MutexTimeOutInMs);
                        if (!isAcquired)
                        {
                            throw new System.IO.IOException("Unable to lock mutex file for deleting");
                        }
                    }
                    catch (AbandonedMutexException e)
                    {
                        Log.Warn("The mutex is abandoned by another thread by exiting without releaseing it.", e);
                        isAcquired = true;
                    }

                    if (!File.Exists(filePath))
                    {
                        return;
                    }
                    File.Delete(filePath);
                }
                finally
                {
                    if (isAcquired)
                    {
                        writeAccessFileMutex.ReleaseMutex();
                    }
                }
            }
        }

        /// <summary>
        /// Deletes all the files in this folder
        /// </summary>
        public void DeleteAllFiles()
        {
            //directory doesn't exist no need to delete the files
            if (!Directory.Exists(_path))
            {
                return;
            }

            var errorFiles = Directory.EnumerateFiles(_path);
            foreach (var fileName in errorFiles)
            {
                string temp = Path.GetFileName(fileName);
                DeleteFile(temp);
            }
        }

        /// <summary>
        /// Checks if a file exists in the OfflineAppStorage folder
        /// </summary>
        /// <param name="fileName"></param>
        /// <returns></returns>
        public bool FileExists(string fileName)
        {
            // Construct output filename
            var filePath = Path.Combine(_path, fileName);

            var exists = false;

            using (var fileMutex = new Mutex(false, GetMutexName(filePath)))
            {
                bool isAcquired = false;
                try
                {
                    // Wait MutexTimeOutInMs for the mutex
                    isAcquired = fileMutex.WaitOne(MutexTimeOutInMs);
                    if (!isAcquired)
                    {
                        throw new System.IO.IOException("Unable to lock mutex file for checking existence");
                    }
                }
                // Mutex.WaitOne throws AbandonedMutexException if the owning thread
                // terminated prematurely without releasing the mutex.
                catch (AbandonedMutexException e)
                {
                    // This exception indicates a serous error and we ignore it considering that thread in complete execution anyway.
                    Log.Warn("The mutex is abandoned by another thread by exiting without releaseing it.", e);
                    isAcquired = true;
                }

                // check for exists
                exists = File.Exists(filePath);

                // don't leave the mutex
                if (isAcquired)
                {
                    fileMutex.ReleaseMutex();
                }
            }

            return exists;
        }
    }
}
