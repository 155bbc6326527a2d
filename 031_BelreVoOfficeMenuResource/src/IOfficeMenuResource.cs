/*
 * Builds pruned Office menu XML and keeps a compressed disk copy of it, with a registry flag under
 * OfficeIntegration deciding whether that copy may be used. Subclasses supply GetResource, which
 * prunes an XIncludeNameHandler-loaded document with a fixed set of PruneInfo rules. The base
 * class reads the cache only when the files exist and the flag is true. Writers clear the flag,
 * delete the old files, write the content and its hash, and set the flag again only after both
 * writes succeed, so an interrupted write leaves the cache marked invalid. Global settings come
 * straight from an embedded resource with no pruning or cache.
 */
using System;
using System.Text;
using System.Xml.Linq;
using System.IO;
using System.Security.Cryptography;
using BelreVo.Interop.OfficeMenuResource;
using System.Reflection;
using BelreVo.Platform.DataServices;
using BelreVo.Utilities.Atlas;
using System.IO.Compression;


namespace BelreVo.Office.MenuResource
{ 
    /// <summary>
    /// Base class for all office resources, implements the basic algorithm
    /// of reading, writing and getting resources. This class is not thread safe
    /// by itself, but should be used in thread safe env.
    /// </summary>
    /// 
    internal abstract class OfficePrunableResourceWithCache
    {
        public readonly string ResourceName;        

        protected OfficeDiskCache _cache;
        /// <summary>
        /// Registry value name under Constants.OfficeIntegrationPath whose boolean marks this
        /// resource's cache files as usable.
        /// </summary>
        protected string _cacheValidKey;

        public abstract string GetResource(PruneArgs args);

        protected OfficePrunableResourceWithCache(OfficeDiskCache cache, ResourceInfo resourceInfo)
        {
            _cache = cache;
            ResourceName = resourceInfo.ResourceName;
            _cacheValidKey = resourceInfo.CacheValidKey;
        }

        /// <summary>
        /// Stored format is base64 of a 4-byte prefix holding the UTF-16 byte count of the text,
        /// followed by the gzip stream. For "ab" the prefix holds 4, since each character takes two
        /// bytes. Decompress relies on this prefix to size its buffer.
        /// </summary>
        private static string Compress(string text)
        {
            byte[] buffer = Encoding.Unicode.GetBytes(text);
            MemoryStream msIn = new MemoryStream();

            // leaveOpen is true so that disposing the gzip stream, which flushes its final block,
            // does not close msIn before its bytes are copied out.
            using (GZipStream gs = new GZipStream(msIn, CompressionLevel.Optimal, true))
            {
                gs.Write(buffer, 0, buffer.Length);
            }

            msIn.Position = 0;
            var compressed = new byte[msIn.Length];
            msIn.Read(compressed, 0, compressed.Length);

            // shift 4 bytes for storing original length of uncompressed string
            var outArray = new byte[compressed.Length + 4];
            Buffer.BlockCopy(compressed, 0, outArray, 4, compressed.Length);
            Buffer.BlockCopy(BitConverter.GetBytes(buffer.Length), 0, outArray, 0, 4);

            return Convert.ToBase64String(outArray);
        }

        /// <summary>
        /// Reverses Compress: it reads the prefix as the exact output size, gunzips the rest, and
        /// decodes the result as UTF-16.
        /// </summary>
        private static string Decompress(string compressedText)
        {
            byte[] inArray = Convert.FromBase64String(compressedText);

            using (MemoryStream msOut = new MemoryStream())
            {
                int length = BitConverter.ToInt32(inArray, 0);

                // Only the bytes after the 4-byte prefix are gzip data, so they are copied into a
                // fresh stream that is then rewound for reading.
                msOut.Write(inArray, 4, inArray.Length - 4);

                byte[] buffer = new byte[length];
                msOut.Position = 0;

                using (GZipStream gzip = new GZipStream(msOut, CompressionMode.Decompress))
                {
                    int offset = 0;
                    int read;
                    // GZipStream.Read may return fewer bytes than requested, so reading repeats
                    // until the buffer is full or the stream reports no more data.
                    while (offset < buffer.Length && (read = gzip.Read(buffer, offset, buffer.Length - offset)) > 0)
                    {
                        offset += read;
                    }
                }

                return Encoding.Unicode.GetString(buffer, 0, buffer.Length);
            }
        }

        /// <summary>
        /// Returns true with decompressed text only when both cache files exist and the registry
        /// flag is set. In every other case it returns false with an empty string, and the caller
        /// then builds the resource itself.
        /// </summary>
        public bool ReadCache(out string content)
        {
            Log.Debug("Try to read " + ResourceName + " from cache...");
            bool exists = CacheExists();
            bool valid = IsCacheValid(_cacheValidKey);

            if (exists && valid)
            {
                string output;
                bool read = _cache.ReadFile(out output);
                if (!read)
                {
                    Log.Error("Failed to read " + ResourceName + " from valid cache");
                    content = "";
                    return read;
                }
                content = Decompress(output);
                return read;
            }

            content = "";
            string msg = valid ? " Cache does not exist." : " Cache is not valid.";
            Log.Warn("Failed to read resource " + ResourceName + "." + msg);
            return false;
        }        

        /// <summary>
        /// Null or empty content returns without touching files or flag, so the empty string a
        /// failed GetResource returns is never cached. On any exception the flag is left false and
        /// the files are deleted.
        /// </summary>
        public void DeleteAndWriteCache(string content)
        {
            try
            {
                if (String.IsNullOrEmpty(content))
                {
                    return;
                }

                // The hash covers the uncompressed text, which is what UpdateValidCache later
                // compares against a freshly built resource.
                string newHashVal = _cache.CalculateHash(content);

                // Set cache to invalid state before writing, any failure during the process will
                // result in a clean cache
                SetCacheValid(_cacheValidKey, false);
                Log.Debug("Modification or invalid " + ResourceName + " cache detected, start to clean obsolete files...");
                // Delete any existing cache file
                _cache.DeleteCache();

                string compressed = Compress(content);
                // Write new cache file and hash value file
                if (_cache.WriteFile(compressed) && _cache.WriteHash(newHashVal))
                {
                    // Cache is now valid
                    SetCacheValid(_cacheValidKey, true);
                }
                else
                {
                    Log.Warn("Failed to write to " + ResourceName + " cache, cache will be cleaned");
                    _cache.DeleteCache();
                }
            }
            catch (Exception e)
            {
                Log.Warn("Failed to update " + ResourceName + " cache. Delete all cache files instead", e);
                SetCacheValid(_cacheValidKey, false);
                _cache.DeleteCache();
            }
        }

        // Update ribbon cache when needed, should be called by child object's child class
        public void UpdateValidCache(PruneArgs args)
        {
            // Rebuilds the resource and compares its hash with the stored one. Equal hashes
            // restore the flag and keep the files; different hashes go through
            // DeleteAndWriteCache. If the rebuild yields an empty string, DeleteAndWriteCache
            // returns early and the flag stays false, so the next read rebuilds.
            try
            {
                string newContent = GetResource(args);
                string newHashVal = _cache.CalculateHash(newContent);

                // Set cache to invalid state before updating process
                SetCacheValid(_cacheValidKey, false);

                Log.Debug("Valid " + ResourceName + " cache detected, start to update current cache...");

                string oldHashVal;
                if (!_cache.ReadHash(out oldHashVal))
                {
                    // A missing hash file becomes an empty string, which never equals a
                    // 32-character MD5 hex string, so the cache gets rewritten.
                    oldHashVal = "";
                }

                // If nothing is changed, mark the cache as valid and return
                if (String.Equals(oldHashVal, newHashVal))
                {
                    Log.Debug("No modification of " + ResourceName + " cache detected, no update needed");
                    SetCacheValid(_cacheValidKey, true);
                    return;
                }

                DeleteAndWriteCache(newContent);

            }
            catch (Exception e)
            {
                Log.Warn("Failed to update " + ResourceName + " cache. Delete all cache files instead", e);
                SetCacheValid(_cacheValidKey, false);
                _cache.DeleteCache();
            }
        }

        // Get DisableCache from RegistryUtility, default as false
        public bool CacheDisabled()
        {
            return RegistryHelper.GetRegistryBoolSetting(Constants.OfficeIntegrationPath, Constants.DisableOfficeCacheSetting,
                false);
        }

        protected bool CacheExists()
        {
            return _cache.CacheExists();
        }

        // Using registry utility to read cache valid setting
        protected bool IsCacheValid(string key)
        {
            // An absent key reads as false, so the cache counts as invalid until a write succeeds.
            return RegistryHelper.GetRegistryBoolSetting(Constants.OfficeIntegrationPath, key, false);
        }

        // Using registry utility to write cache valid setting
        protected void SetCacheValid(string key, bool valid)
        {
            RegistryHelper.SetRegistryBoolSetting(Constants.OfficeIntegrationPath, key, valid);
        }
    }

    // Ribbon resource (xml)
    internal class OfficeRibbonResource : OfficePrunableResourceWithCache
    {
        public readonly string OfficeVersion;
        private readonly XDocument _menu;

        // Constructor with parameters, can be used by child class
        public OfficeRibbonResource(string officeVersion, string cacheDir, ResourceInfo resourceInfo)
            : base(new OfficeRibbonCache(resourceInfo.ResourceName, Constants.RibbonCacheSubDir + cacheDir + "\\" + "Office" + officeVersion), resourceInfo)
        {
            // Cache files go under RibbonCacheSubDir + cacheDir + "\Office" + officeVersion,
            // giving each Office version its own copy. With cacheDir "\AB-X1\7" and version "16",
            // the subdirectory is "OFFICE_RIBBON_CACHE\AB-X1\7\Office16". Load failures are logged
            // and leave _menu unset rather than throwing.
            try
            {
                OfficeVersion = officeVersion;
                _menu = XIncludeNameHandler.HandleXInclude(resourceInfo.FileName);

            }
            catch (Exception e)
            {
                Log.Error("Failed to initialze OfficeRibbonResource instance", e);
            }
            
        }

        public override string GetResource(PruneArgs args)
        {

            try
            {
                // Written into the caller's args so OfficeVersionPrune can read it from
                // args.OfficeVersion. The manager passes one shared PruneArgs, so the value
                // persists from call to call.
                args.OfficeVersion = OfficeVersion;
                var pruner = new Pruner();

                // The ribbon adds user-info, internal-user, custom-toolbar, office-version and apv
                // rules that the action map lacks; the action map uses license rules instead.
                pruner.AddPruneInfo(PruneInfo.CaccessPruneInfo);
                pruner.AddPruneInfo(PruneInfo.UserInfoPruneInfo);
                pruner.AddPruneInfo(PruneInfo.InternalUserPruneInfo);
                pruner.AddPruneInfo(PruneInfo.CustomToolbarPruneInfo);
                pruner.AddPruneInfo(PruneInfo.OfficeVersionPruneInfo);
                pruner.AddPruneInfo(PruneInfo.AndSetPruneInfo);
                pruner.AddPruneInfo(PruneInfo.OrSetPruneInfo);
                pruner.AddPruneInfo(PruneInfo.ApvPruneInfo);

                return pruner.PruneXml(_menu, args).ToString();

            }
            catch (Exception e)
            {
                // Returning an empty string also keeps DeleteAndWriteCache from storing the failed
                // result.
                Log.Error("Failed to prune BelreVo Office addin ribbon xml, an empty string will be returned", e);
                return "";
            }
        }
    }

    // ActionMap resource (xml)
    internal class OfficeActionMapResource : OfficePrunableResourceWithCache
    {
        private readonly XDocument _actionMap;

        // Constructor with parameters
        public OfficeActionMapResource(string cacheDir)
            : base(new OfficeActionMapCache(ResourceInfo.ActionMapResourceInfo.ResourceName, Constants.RibbonCacheSubDir + cacheDir), ResourceInfo.ActionMapResourceInfo)
        {
            // The cache sits directly under RibbonCacheSubDir + cacheDir with no Office version
            // segment, so one copy serves every version. Load failures are logged and leave
            // _actionMap unset.
            try
            {
                _actionMap = XIncludeNameHandler.HandleXInclude(Constants.ActionMapFileName);
            }
            catch (Exception e)
            {
                Log.Error("Failed to initialze OfficeActionMapResource instance", e);
            }
        }

        public override string GetResource(PruneArgs args)
        {

            try
            {
                var pruner = new Pruner();
                pruner.AddPruneInfo(PruneInfo.CaccessPruneInfo);
                pruner.AddPruneInfo(PruneInfo.LicensePruneInfo);
                pruner.AddPruneInfo(PruneInfo.AndSetPruneInfo);
                pruner.AddPruneInfo(PruneInfo.OrSetPruneInfo);
                return pruner.PruneXml(_actionMap, args).ToString();

            }
            catch (Exception e)
            {
                Log.Error("Failed to prune BelreVo Office addin action map xml, an empty string will be returned", e);
                return "";
            }
        }
    }

    internal class OfficeGlobalSettingResource
    {

        public string GetResource()
        {
            try
            {
                // Reads the embedded file under the same prefix as Constants.ResourceFilePrefix.
                // If the resource is missing, GetManifestResourceStream returns null, the
                // StreamReader constructor throws, and the catch returns an empty string.
                string path = "BelreVo.Office.MenuResource.aom." + Constants.OfficeGlobalSettingFileName;
                using (var stream = Assembly.GetExecutingAssembly().GetManifestResourceStream(path))
                using (var reader = new StreamReader(stream))
                {
                    return reader.ReadToEnd();
                }
            }
            catch (Exception e)
            {
                Log.Error("Failed to retrieve Office global settings resource, an empty string will be returned", e);
                return "";
            }
        }
    }
}
