// Stand-in for the maker's service broker (DataService), which names the address of each of the
// maker's web services. The addresses are read from stubs/data/DataService/ServiceBroker/services.json
// (a name for each service; this machine where the services are stood in).
using System;
using System.IO;
using System.Runtime.InteropServices;
using Newtonsoft.Json.Linq;

namespace BelreVo.Interop.DataService
{
    [Guid("3A7C5E19-8D24-4B6F-9E03-C1F2B4D6A875")]
    [ComVisible(true)]
    public interface IServiceBroker
    {
        /// <summary>
        /// The address of the service, or an empty string when the broker does not know it.
        /// </summary>
        string Url(string serviceName);
    }

    [ComImport]
    [Guid("D3A621F7-6B77-4D33-B2AA-C490692A9B63")]
    [CoClass(typeof(ServiceBrokerClass))]
    public interface ServiceBroker : IServiceBroker
    {
    }

    [Guid("F29B4C61-7A35-4E8D-B0C6-5D1E8A3F2B94")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    public class ServiceBrokerClass : ServiceBroker
    {
        public string Url(string serviceName)
        {
            var file = Path.Combine(ExecutorClass.DataDirectory, "ServiceBroker", "services.json");
            if (string.IsNullOrEmpty(serviceName) || !File.Exists(file))
                return string.Empty;
            return (string)JObject.Parse(File.ReadAllText(file))[serviceName] ?? string.Empty;
        }
    }
}
