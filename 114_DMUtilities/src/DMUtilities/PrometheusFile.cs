/*
 * Resolves a component's file path from a GUID through a COM file reference at construction and
 * keeps only the resulting string.
 */
using BelreVo.Interop.OnlineComponentsAPI;

namespace DMUtilities
{
    public class PrometheusFile
    {
        /// <summary>
        /// Expression-bodied, so each access builds a new instance and repeats the COM lookup.
        /// </summary>
        public static PrometheusFile FastTrackExamples => new PrometheusFile("{ED3CAFE1-04E9-456E-A4EC-A34AD741FE9D}");
        public static PrometheusFile PrintWorkbook => new PrometheusFile("{1D37839F-058B-4386-A174-5862B19EB621}");

        public PrometheusFile(string guid)
        {
            IFileReference fileReference = new FileReferenceClass();
            fileReference.ResetReference(guid);
            _path = fileReference.GetComponentPath();
            ComObjectReleaser.ReleaseIfNotNull(fileReference);
        }

        public string Path => _path;

        private readonly string _path;
    }
}
