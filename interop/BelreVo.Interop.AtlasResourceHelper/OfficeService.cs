// The program's Office resources (AtlasResourceHelper), written from their callers. A resource is
// read from the file of its name in the resources folder of FDSFileLocations ("ResourceDir").
// The product validity list comes from the licence service, which this program cannot reach: it
// always answers with no valid products.
using System.IO;
using System.Runtime.InteropServices;
using BelreVo.Interop.FDSSettingsDLL;

namespace BelreVo.Interop.AtlasResourceHelper
{
    [Guid("5F7C3A29-8D14-4E6B-B2A0-9C1D4E7F3A85")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IOfficeService
    {
        string Get(string resourceName, bool forceNewValue);

        /// <summary>Fetches the resource afresh in the background; a later Get reads it.</summary>
        void AsyncExecute(string resourceName, bool forceNewValue);
    }

    [Guid("A4D81B6E-27C3-4F95-8E0A-3B6F1C9D2E47")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    public class OfficeServiceClass : IOfficeService
    {
        private const string ProductValidity = "ATLAS_PRODUCT_VALIDITY";

        public string Get(string resourceName, bool forceNewValue)
        {
            if (resourceName == ProductValidity)
                return string.Empty;

            var file = Path.Combine(new FDSFileLocationsClass().getFileLocationsDirectory("ResourceDir"), resourceName);
            return File.Exists(file) ? File.ReadAllText(file) : string.Empty;
        }

        /// <summary>
        /// The resources are the files themselves, which Get always reads afresh: there is nothing
        /// to fetch ahead.
        /// </summary>
        public void AsyncExecute(string resourceName, bool forceNewValue)
        {
        }
    }
}
