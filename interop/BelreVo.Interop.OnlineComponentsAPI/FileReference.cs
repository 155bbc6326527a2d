using System;
using System.Runtime.InteropServices;

namespace BelreVo.Interop.OnlineComponentsAPI
{
    /// <summary>
    /// A reference to one online component's file, by the component's GUID.
    /// </summary>
    [Guid("6B3E0D58-A9C2-4F71-8D14-2E7C5B9A0F36")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IFileReference
    {
        void ResetReference(string guid);

        /// <summary>The full path of the component's file, from the user's configuration; empty when it has none.</summary>
        string GetComponentPath();
    }

    [Guid("C17A4E92-5D3B-4F08-B6E1-93D2A7C0E845")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    public class FileReferenceClass : IFileReference
    {
        private string _guid;

        public void ResetReference(string guid)
        {
            _guid = guid;
        }

        public string GetComponentPath()
        {
            if (string.IsNullOrEmpty(_guid))
                return string.Empty;
            var config = new ConfigFileClass();
            config.LoadFromUsersCurrentConfig(false);
            return config.GetFullPathFromGuid(_guid) ?? string.Empty;
        }
    }
}
