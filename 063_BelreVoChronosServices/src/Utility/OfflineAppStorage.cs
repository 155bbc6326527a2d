using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using BelreVo.Interop.FDSSettingsDLL;
using BelreVo.Utilities.Office;

namespace BelreVo.Chronos.Services.Utility
{
    /// <summary>
    /// An encapsulated, encrypted App storage directory
    /// </summary>
    internal class OfflineAppStorage
    {
        /// <summary>
        /// The setting name of the BelreVo directory
        /// </summary>
        private const string BelreVoDataDirSetting = "BelreVoDir";

        /// <summary>
        /// The BelreVo directory in which all App data is stored
        /// </summary>
        private static readonly string BelreVoDirLocation =
            new FDSFileLocationsClass().getFileLocationsDirectory("BelreVoDir");

        /// <summary>
        /// The name of the Main App storage directory within the BelreVo directory 'BelreVoDir'
        /// </summary>
        private const string OfflineAppStorageDir = "OfflineAppStorage";

        /// <summary>
        /// The prefix for all mutexes used by storage.
        /// </summary>
        private const string MutexPrefix = "MutexStorageDir_";

        /// <summary>
        /// All files start with this follow by a new line
        /// </summary>
        private const string EncryptionPrefix = "ALVATECEncryptionVersion=";

        /// <summary>
        /// Key and IV are 16 ASCII bytes each, matching the 128 bit block size set below.
        /// </summary>
        private static readonly byte[] EncryptionKey = Encoding.ASCII.GetBytes("KEY_PLACEHOLDER_");
        private static readonly byte[] EncryptionIv = Encoding.ASCII.GetBytes("IV_PLACEHOLDER__");
        private const int EncryptionBlockSize = 128;
        /// <summary>
        /// Version number written into the file header; ReadFile refuses any file whose header
        /// carries a different number.
        /// </summary>
        private const int EncryptionTypeCfbRij = 3;
        private const CipherMode EncryptionCipherMode = CipherMode.CFB;
        /// <summary>
        /// No padding is needed because CFB with an 8 bit feedback size encrypts byte by byte, so
        /// the ciphertext length equals the UTF-8 plaintext length.
        /// </summary>
        private const PaddingMode EncryptionPaddingMode = PaddingMode.None;
        private const int EncryptionFeedbackSize = 8;
        /// <summary>
        /// Ciphertext is written in chunks of this size; for example 5000 bytes become two 2048
        /// byte writes plus one 904 byte write.
        /// </summary>
        private const int FileOutputBufferSize = 2048;

        /// <summary>
        /// Both reads and writes give up with an IOException if the named mutex is not acquired
        /// within half a second.
        /// </summary>
        private const int MutexTimeOutInMs = 500;

        /// <summary>
        /// The absolute path of this app
        /// </summary>
        private readonly string _path;

        /// <summary>
        /// Create an encapsulated App storage directory
        /// </summary>
        /// <param name="relativePath"></param>
        public OfflineAppStorage(string relativePath)
        {
            // relativePath is combined as given, so a rooted value replaces the earlier path
            // segments.
            _path = Path.Combine(BelreVoDirLocation, OfflineAppStorageDir, relativePath);
        }
        
        /// <summary>
        /// This is a method which stream reads the first line of a file to determine the encryption version of the 
        /// file being passed into the content function. if a file starts with "ALVATECEncryptionVersion=" following by an number
        /// then that is the version given out for that file. This will check to make sure that the given version is correct.
        /// A file with no version will return false
        /// </summary>
        /// <param name="contents">The given text</param>
        /// <param name="versionNo"></param>
        /// <param name="offset"></param>
        /// <returns></returns>
        private static bool GetEncryptionVersion(byte[] contents, out int versionNo, out int offset)
        {
            versionNo = -1;
            offset = -1;

            // Too short to hold even the prefix, so there can be no header.
            if (contents.Length < EncryptionPrefix.Length)
            {
                return false;
            }

            string versionString = null;
            // Scans for the first line feed; the header is the bytes before it and the ciphertext
            // starts right after it. For example a header "ALVATECEncryptionVersion=3" followed
            // by a line feed gives offset 28.
            for (int i = 1, len = contents.Length; i < len; i++)
            {
                if (contents[i] == 0x0A)
                {
                    versionString = new string(Encoding.UTF8.GetChars(contents, 0, i));
                    offset = i + 1;
                    break;
                }
            }

            // No line feed was found, so the whole file is treated as having no header.
            if (string.IsNullOrEmpty(versionString))
            {
                return false;
            }

            if (!versionString.StartsWith(EncryptionPrefix, StringComparison.InvariantCulture))
            {
                return false;
            }

            // The text after the prefix must parse as a whole integer; any trailing characters
            // fail the parse.
            if (!int.TryParse(versionString.Substring(EncryptionPrefix.Length), out versionNo))
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Encrypt a string using a cryptography provider using a known key. 
        /// </summary>
        /// <param name="plainText">The given text</param>
        /// <returns></returns>
        private static byte[] EncryptStringToBytes(string plainText)
        {
            // Empty or null content encrypts to null; WriteFile then writes only the header line.
            if (string.IsNullOrEmpty(plainText))
            {
                return null;
            }
            
            byte[] result;
            // Create an RijndaelManaged object 
            // with the specified key and IV. 
            using (RijndaelManaged rijAlg = new RijndaelManaged())
            {
                rijAlg.BlockSize = EncryptionBlockSize;
                rijAlg.Key = EncryptionKey;
                rijAlg.IV = EncryptionIv;
                rijAlg.Mode = EncryptionCipherMode;
                rijAlg.Padding = EncryptionPaddingMode;
                rijAlg.FeedbackSize = EncryptionFeedbackSize;
                // Create an encryptor to perform the stream transform. 
                ICryptoTransform encryptor = rijAlg.CreateEncryptor(EncryptionKey, EncryptionIv);
                using (MemoryStream ms = new MemoryStream())
                {
                    // Create the streams used for encryption. 
                    using (CryptoStream csEncrypt = new CryptoStream(ms, encryptor, CryptoStreamMode.Write))
                    {
                        // Disposing the writer flushes and finalises the crypto stream before the
                        // memory stream is read on the next line.
                        using (StreamWriter swEncrypt = new StreamWriter(csEncrypt, Encoding.UTF8))
                        {
                            swEncrypt.Write(plainText);
                        }
                        result = ms.ToArray();
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Decrypt a string given bytes iff the bytes are valid
        /// </summary>
        /// <param name="cipherText"></param>
        /// <param name="offset"></param>
        /// <returns></returns>
        private static string DecryptStringFromBytes(byte[] cipherText, int offset)
        {
            // An offset at or past the end means a header with no ciphertext, which reads back as
            // null, the same as an empty file.
            if (cipherText == null || cipherText.Length == 0 || offset >= cipherText.Length)
            {
                return null;
            }

            string decryptedString = null;

            // Create an RijndaelManaged object 
            // with the specified key and IV. 
            using (RijndaelManaged rijAlg = new RijndaelManaged())
            {
                rijAlg.BlockSize = EncryptionBlockSize;
                rijAlg.Key = EncryptionKey;
                rijAlg.IV = EncryptionIv;
                rijAlg.Mode = EncryptionCipherMode;
                rijAlg.Padding = EncryptionPaddingMode;
                rijAlg.FeedbackSize = EncryptionFeedbackSize;

                // Create a decrytor to perform the stream transform. 
                ICryptoTransform decryptor = rijAlg.CreateDecryptor();

                // Create the streams used for decryption. 
                int cipherTextLength = cipherText.Length - offset;
                // Decrypts only the bytes after the header line.
                using (MemoryStream msDecrypt = new MemoryStream(cipherText, offset, cipherTextLength))
                {
                    using (CryptoStream csDecrypt 
                        = new CryptoStream(msDecrypt, decryptor, CryptoStreamMode.Read))
                    {
                        using (StreamReader srDecrypt 
                            = new StreamReader(csDecrypt, System.Text.Encoding.UTF8))
                        {
                            decryptedString = srDecrypt.ReadToEnd();
                        }
                    }
                }
            }

            return decryptedString;
        }
        
        /// <summary>
        /// Create a standard prefixed mutex from a path
        /// </summary>
        /// <param name="path"></param>
        /// <returns></returns>
        private static string GetMutexName(string path)
        {
            // The mutex name uses only the file name, so files with the same name in different app
            // directories share one lock.
            return MutexPrefix + Path.GetFileName(path);
        }

        /// <summary>
        /// Reads a file from the directory in BelreVoData stored with the Mutex lock in place
        /// </summary>
        /// <param name="filename">The full path of the file</param>
        /// <returns></returns>
        public string ReadFile(string filename)
        {
            string fullPath = Path.Combine(_path, filename);
            // A missing file reads as null rather than throwing.
            if (!File.Exists(fullPath))
            {
                return null;
            }

            string fileContents;
            using (Mutex mutex = new Mutex(false, GetMutexName(fullPath)))
            {
                // The lock is taken after the existence check, so a file written or removed in
                // between is not covered by that check.
                if (!mutex.WaitOne(MutexTimeOutInMs))
                {
                    throw new IOException("Unable to lock mutex file for reading");
                }
                byte[] fileContentsBytes = File.ReadAllBytes(fullPath);
                
                // An empty file reads as null, the same as a missing file.
                if (fileContentsBytes.Length == 0)
                {
                    return null;
                }

                int fileVersion, fileVersionOffset;
                if (!GetEncryptionVersion(fileContentsBytes, out fileVersion, out fileVersionOffset))
                {
                    throw new IOException("Unsupported file format");
                }
                // Only the CFB version written by WriteFile is accepted.
                if (fileVersion != EncryptionTypeCfbRij)
                {
                    throw new IOException("Unsupported Encryption Method");
                }
                fileContents = DecryptStringFromBytes(fileContentsBytes, fileVersionOffset);
            }

            return fileContents;
        }

        /// <summary>
        /// Create a file within a (temporary) directory act as a cache for this
        /// </summary>
        /// <param name="filename">The file name (not full path)</param>
        /// <param name="content"></param>
        public void WriteFile(string filename, string content)
        {
            // Creates the app directory on first write, so ReadFile on a new directory simply
            // finds no file.
            if (!Directory.Exists(_path))
            {
                Directory.CreateDirectory(_path);
            }

            string fullPath = Path.Combine(_path, filename);
            // Serialises writers and readers of the same file name across processes through a
            // named system mutex.
            using (Mutex mutex = new Mutex(false, GetMutexName(fullPath)))
            {
                if (!mutex.WaitOne(MutexTimeOutInMs))
                {
                    throw new IOException("Unable to lock mutex file for writing");
                }
                string prefix = EncryptionPrefix + EncryptionTypeCfbRij + "\n";
                byte[] prefixBytes = Encoding.ASCII.GetBytes(prefix);
                byte[] encryptFileBytes = EncryptStringToBytes(content);

                // File.Create truncates any existing file, so the header and ciphertext always
                // replace the old contents.
                using (FileStream fs = File.Create(fullPath))
                {
                    fs.Write(prefixBytes, 0, prefixBytes.Length);
                    //Writing in 2KB chunks
                    int offset = 0;
                    int length = encryptFileBytes != null ? encryptFileBytes.Length : 0;
                    for (; length >= FileOutputBufferSize; length -= FileOutputBufferSize)
                    {
                        fs.Write(encryptFileBytes, offset, FileOutputBufferSize);
                        offset += FileOutputBufferSize;
                    }
                    if (length > 0)
                    {
                        fs.Write(encryptFileBytes, offset, length);
                    }
                }
            }
        }
    }
}
