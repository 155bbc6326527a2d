/*
 * Describes one file in the online file tree: its path from the base class, plus description,
 * owner and last write time in UTC. The string constructor parses the write time from text; the
 * DateTime constructor takes it as given.
 */
using System;
using BelreVo.Platform.Application.ICS.IO;

namespace BelreVo.Platform.Application.ICS.Model.OnlineFileSystem
{
    [Serializable]
    public class OnlineFileInfo : OnlineFileSystemItemInfo
    {
        private string _description = string.Empty;
        public string Description
        {
            get { return _description; }
            set
            {
                // A null value is stored as an empty string.
                _description = value ?? string.Empty;
            }
        }

        private string _owner = string.Empty;
        public string Owner
        {
            get { return _owner; }
            set
            {
                _owner = value ?? string.Empty;
            }
        }

        private DateTime _lastWriteTimeUtc = DateTime.UtcNow;
        public DateTime LastWriteTimeUtc
        {
            get { return _lastWriteTimeUtc; }
            set { _lastWriteTimeUtc = value; }
        }

        private OnlineFileInfo()
        {
        }

        public OnlineFileInfo(FilePathInfo guiFilePathInfo, string description, string owner, string lastWriteTimeUtc)
            : base(guiFilePathInfo)
        {

            _description = description;
            _owner = owner;

            // The appended 'Z' makes TryParse read the text as UTC and return local time, which
            // ToUniversalTime turns back into UTC. If parsing fails, the current local time is
            // used and converted the same way.
            if (!DateTime.TryParse(lastWriteTimeUtc + 'Z', out _lastWriteTimeUtc))
            {
                _lastWriteTimeUtc = DateTime.Now;
            }
            _lastWriteTimeUtc = _lastWriteTimeUtc.ToUniversalTime();
        }

        public OnlineFileInfo(FilePathInfo guiFilePathInfo,
                              string description,
                              string owner,
                              DateTime lastWriteTimeUtc)
            : base(guiFilePathInfo)
        {
            _description = description;
            _owner = owner;
            _lastWriteTimeUtc = lastWriteTimeUtc;
        }
    }
}
