using System;
using System.ComponentModel;
using System.IO;
using System.Security.Cryptography;

namespace RMSContribution
{
    /// <summary>
    /// A file attached to the contribution, as the attachments list shows it. LocalHash and
    /// RemoteHash are the MD5 of the local copy and of the repository's copy (lower-case hex, as
    /// the contribution service lists it); they differ when one side has changed.
    /// </summary>
    public class Attachment : INotifyPropertyChanged
    {
        private string name;
        private long size;
        private string localFile;
        private int downloadPercentage;
        private int uploadPercentage;

        public event PropertyChangedEventHandler PropertyChanged;

        public string Name
        {
            get { return name; }
            set { name = value; Changed("Name"); }
        }

        public long Size
        {
            get { return size; }
            set { size = value; Changed("Size"); }
        }

        public string LocalFile
        {
            get { return localFile; }
            set { localFile = value; Changed("LocalFile"); }
        }

        public int DownloadPercentage
        {
            get { return downloadPercentage; }
            set { downloadPercentage = value; Changed("DownloadPercentage"); }
        }

        public int UploadPercentage
        {
            get { return uploadPercentage; }
            set { uploadPercentage = value; Changed("UploadPercentage"); }
        }

        public string LocalHash { get; set; }

        public string RemoteHash { get; set; }

        /// <summary>
        /// Hashes the local file again.
        /// </summary>
        public void UpdateLocalHash()
        {
            using (MD5 md5 = MD5.Create())
            using (FileStream stream = File.OpenRead(LocalFile))
            {
                LocalHash = BitConverter.ToString(md5.ComputeHash(stream)).Replace("-", "").ToLowerInvariant();
            }
        }

        private void Changed(string property)
        {
            PropertyChangedEventHandler handler = PropertyChanged;
            if (handler != null)
            {
                handler(this, new PropertyChangedEventArgs(property));
            }
        }
    }
}
