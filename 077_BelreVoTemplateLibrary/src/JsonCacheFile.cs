using System;
using System.IO;

using newtonJson = Newtonsoft.Json;

namespace BelreVo.TemplateLibrary
{
    /// <summary>
    /// A cache class to store persistent data in a BelreVo Templates standard directory in JSON format
    /// </summary>
    internal abstract class JsonCacheFile<T> where T: new()
    {
        private readonly IInputOutput _ioImpl;
        private readonly ISettings _settings;

        protected JsonCacheFile(IInputOutput ioImpl, ISettings settings)
        {
            _ioImpl = ioImpl;
            _settings = settings;
        }

        internal bool HasChanged { get; set;  }

        /// <summary>
        /// Derived classes override this; the base value would make the full path the cache
        /// directory itself.
        /// </summary>
        virtual protected string Filename => "";

        protected T Data { get { return _data; } set { _data = value; } }
        private T _data = new T();

        protected string FullPath => Path.Combine(_settings.CachePath(), Filename);

        protected string Serialize()
        {
            return newtonJson.JsonConvert.SerializeObject(_data);
        }

        protected void Deserialize(string json)
        {
            // A JSON "null" file sets the data to null, replacing the default instance.
            _data = newtonJson.JsonConvert.DeserializeObject<T>(json);
        }

        /// <summary>
        /// Saves the data to the default file location
        /// </summary>
        internal void Save()
        {
            try
            {
                // A failure to create the directory skips the save and is logged, so callers are
                // not interrupted.
                _ioImpl.EnsurePathExists(FullPath);
            }
            catch (Exception ex)
            {
                TLLog.Error($"Failed to create the directory for '{FullPath}'", ex);
                return;
            }

            _ioImpl.SaveFileAs(Serialize(), FullPath);
        }

        /// <summary>
        /// Loads the data from the default file location
        /// </summary>
        internal void Load()
        {
            try
            {
                // A missing file or directory leaves the default empty data in place, which is the
                // expected first-run state.
                var jsonContent = _ioImpl.ReadAllText(FullPath);

                Deserialize(jsonContent);
            }
            catch (FileNotFoundException)
            {
                // File doesn't exist, that's fine. We may be the first program to use it.
            }
            catch (DirectoryNotFoundException)
            {
                // No directory, no file, continue
            }
            catch (Exception ex)
            {
                TLLog.Error($"Unexpected error loading '{FullPath}'", ex);
            }
        }

    }
}
