/*
 * Abstract base for items in the online file tree: it holds the item's path and answers data
 * requests by raising PropertyChangedWithData. Subclasses override RequestForCopyOfData to answer
 * more property names and call this version for "Path".
 */
using System;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.IO;

namespace BelreVo.Platform.Application.ICS.Model.OnlineFileSystem
{
    [Serializable]
    public abstract class OnlineFileSystemItemInfo : IAsyncRequestForData, INotifyPropertyChangedWithData
    {
        public static string PathProperty = "Path";

        protected FilePathInfo _guiFilePathInfo = FilePathInfo.Empty;
        public FilePathInfo GuiFilePathInfo
        {
            get { return _guiFilePathInfo; }
        }

        public OnlineFileSystemItemInfo(FilePathInfo guiFilePathInfo)
        {
            _guiFilePathInfo = guiFilePathInfo;
        }

        protected OnlineFileSystemItemInfo()
        {
        }

        #region IAsyncRequestForData
        public virtual void RequestForCopyOfData(string PropertyName)
        {
            object data = null;
            // Only "Path" is answered here; any other name leaves data null and raises nothing.
            if (PropertyName == "Path")
            {
                data = GuiFilePathInfo;
            }

            if (data != null)
            {
                OnPropertyChanged(PropertyName, data);
            }
        }
        #endregion

        #region INotifyPropertyChangedWithData
        public event EventHandler<PropertyChangedWithDataEventArgs> PropertyChangedWithData;
        protected void OnPropertyChanged(string propertyName, object data)
        {
            // Copying the handler first guards against it being removed between the check and the
            // call.
            var handler = PropertyChangedWithData;
            if (handler != null)
            {
                handler(this, new PropertyChangedWithDataEventArgs(propertyName, data));
            }
        }
        #endregion
    }
}
