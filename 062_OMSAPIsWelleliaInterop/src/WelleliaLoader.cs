/*
 * Loads a fixed list of assemblies from a base folder on a background thread and forces
 * compilation of the public methods declared on each of their types. When that thread reaches the
 * type named CT.API.API, it creates and initialises an instance, keeps it in WelleliaObj, and
 * fills idMappings with account ID pairs from a SQL query. LoadWelleliaAssembly starts the thread,
 * and StartAPI blocks until the thread ends. LoadOrders and FetchMappingIDS then read what the
 * thread stored, so calling them earlier may see null fields.
 */
using System;
using System.Reflection;
using System.Threading;

namespace OMSAPIs.WelleliaInterop
{
    public class WelleliaLoader : IWelleliaLoader
    {
        /// <summary>
        /// Runs once per loader: a Thread cannot be restarted, so a second call to
        /// LoadWelleliaAssembly throws when Start is called again.
        /// </summary>
        Thread jitter = new Thread((argObj) =>
        {
            // The thread argument must be the loader itself, as passed by jitter.Start(this).
            var loader = (WelleliaLoader)argObj;
            var basePath = loader.GetBasePath();
            var files = new[] {
                    "CTApplicationAPI.dll",
                    "CTCompliance.dll",
                    "CTCalculationAPI.dll",
                    "CTTransactionAPI.dll",
                    "MeridianNET2API.dll",
                    "CTCultureConstants.dll",
                };

            try
            {
                foreach (var file in files)
                {
                    // Each file is loaded from the lib subfolder. If loading a file or reading its
                    // types throws, the outer catch ends the loop, and later files are skipped.
                    dynamic structures = Assembly.UnsafeLoadFrom(CreatePath(basePath, "lib", file)).GetTypes();
                    foreach (dynamic structure in structures)
                    {
                        try
                        {
                            dynamic methods = structure.GetMethods(BindingFlags.DeclaredOnly | BindingFlags.Instance | BindingFlags.Static | BindingFlags.Public);
                            foreach (dynamic method in methods)
                            {
                                // PrepareMethod compiles each method now rather than on its first
                                // call. A type whose methods fail here is skipped by the empty
                                // catch below.
                                System.Runtime.CompilerServices.RuntimeHelpers.PrepareMethod(method.MethodHandle);
                            }

                            // Any exception inside this block returns from the thread, so types
                            // and files after this one are not prepared.
                            if (structure.FullName == "CT.API.API")
                            {
                                try
                                {
                                    var fileName = CreatePath(basePath, "config", "CTAthena.ini");

                                    // The ref-returning accessor lets this assignment store the
                                    // created API object in WelleliaObj, which LoadOrders later
                                    // reads; if this branch never runs, WelleliaObj stays null and
                                    // LoadOrders reports the failure through errMsg.
                                    dynamic API = loader.GetWelleliaObj() = Activator.CreateInstance(structure);
                                    API.DisplayAboutBox = false;
                                    // initialise is given the ini path built from the config
                                    // subfolder.
                                    API.initialise(fileName);
                                    dynamic worker = new InvokeWrapper(API.DataAPI);

                                    dynamic request = worker.createRequest();
                                    dynamic requestWorker = new InvokeWrapper(request);

                                    // Selects A_ACCID and A_FDSAUDS for rows whose A_STACDE is 1.
                                    dynamic tb = worker.createSQLQueryCommand(0, "SELECT A_ACCID, A_FDSAUDS FROM T_ATH_ACC WHERE A_STACDE=1");
                                    requestWorker.add(tb);

                                    dynamic response = new InvokeWrapper(worker.sendRequest(request));

                                    dynamic dataResponse   = response.get_Results();

                                    // Only the first result is read, matching the single command
                                    // added to the request.
                                    dynamic row = new InvokeWrapper(dataResponse[0]);

                                    if (row.get_Success())
                                    {
                                        dynamic tbl = new InvokeWrapper(row.get_Rows());
                                        dynamic count = tbl.get_Count();
                                        ref var mappIDs = ref loader.GetIDMappings();
                                        // The array holds two header names plus one pair per row.
                                        // With 3 rows it gets 3*2+2 = 8 slots: headers at 0 and 1,
                                        // rows at 2 to 7.
                                        System.Array.Resize(ref mappIDs, (count * 2) + 2);

                                        mappIDs[0] = "A_FDSAUDS";
                                        mappIDs[1] = "A_ACCID";

                                        // j starts past the headers and advances by two, so row i
                                        // puts A_FDSAUDS at 2+2i and A_ACCID at 3+2i, the same
                                        // order as the headers.
                                        for (uint i = 0, j = 2; i < count; ++i, j += 2)
                                        {
                                            dynamic dataRow = new InvokeWrapper(tbl.get_Item(i));
                                            dynamic fields = dataRow.convert(row.get_Fields());
                                            mappIDs[j] = fields["A_FDSAUDS"];
                                            mappIDs[j + 1] = fields["A_ACCID"];
                                        }
                                    }
                                }
                                catch (Exception)
                                {
                                    // WelleliaObj may already be set here even when the mapping
                                    // query failed.
                                    return;
                                }
                            }
                        }
                        catch { }
                    }

                }
            }
            catch (Exception)
            {
                
            }

        });
        /// <summary>
        /// Filled by the background thread, and null until the mapping query succeeds.
        /// </summary>
        private string[] idMappings;
        private string basePath;
        private Assembly asm;
        private object WelleliaObj;
        public void LoadWelleliaAssembly(string baseLocation)
        {
            basePath = baseLocation;
            var dllFile = CreatePath(baseLocation, "lib", "CTApplicationAPI.dll");
            asm = Assembly.UnsafeLoadFrom(dllFile);

            jitter.Priority = ThreadPriority.Normal;
            jitter.SetApartmentState(ApartmentState.MTA);
            // basePath is assigned before Start so the thread reads it through GetBasePath.
            jitter.Start(this);
        }

        public void StartAPI(string baseLocation, out string errMsg)
        {
            // Polls every 200 ms until the loading thread ends. baseLocation is not used, and
            // errMsg is always empty, so load failures only appear later through LoadOrders.
            while (jitter.IsAlive)
            {
                Thread.Sleep(200);
            }
            errMsg = "";
        }

        public void LoadOrders(string xml, out string retXml, out string errMsg)
        {
            try
            {
                dynamic orderAPI = ((dynamic)WelleliaObj).OrderAPI;
                dynamic worker = new InvokeWrapper(orderAPI);
                // processOrders3 receives the XML and true, and its result is cast to string.
                dynamic msg = (string)worker.processOrders3(xml, true);
                retXml = msg;
            }
            catch (Exception e)
            {
                errMsg = e.Message;
                retXml = "";
                return;
            }
            errMsg = "";
        }

        public void CleanupAPI()
        {
        }

        public void FetchMappingIDS(out string[] retIDS)
        {
            // Hands out the array itself rather than a copy. It is null if the mapping query never
            // succeeded.
            retIDS = idMappings;
        }

        string GetBasePath()
        {
            return basePath;
        }

        ref object GetWelleliaObj()
        {
            return ref WelleliaObj;
        }

        ref string[] GetIDMappings()
        {
            return ref idMappings;
        }

        static string CreatePath(string basePath, string type, string dllName)
        {
            // A null or empty base path falls back to a fixed install folder. Otherwise the parts
            // are joined with backslashes, so base D:\x, lib and a.dll give D:\x\lib\a.dll.
            return string.IsNullOrEmpty(basePath) ? string.Format(@"C:\Program Files\WelleliaTech\CTAthenaAPI\{0}\{1}", type, dllName) :
                string.Format(@"{0}\{1}\{2}", basePath, type, dllName);
        }
    }
}
