using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;

namespace BelreVo.Platform.ApplicationInterface
{
    /// <summary>
    /// What the host creates to load a component: it finds the ComponentApplication subclass in the
    /// component's assembly, creates it with its parameterless constructor, and hands back the
    /// application and its window wrapped for the host.
    /// </summary>
    [ComVisible(true), ClassInterface(ClassInterfaceType.None), Guid("0B5E8C7A-3F41-4D26-9A7E-61C2D4B8F905")]
    [ProgId("BelreVo.Platform.ApplicationInterface.ApplicationLoader")]
    public class ApplicationLoader : IApplicationLoader
    {
        /// <summary>
        /// assembly is a file path or an assembly name.
        /// </summary>
        public void Load(string assembly, IntPtr hwnd, IEventSinkNative eventSink, out IHostedWindowNative window, out IApplicationNative app)
        {
            var loaded = File.Exists(assembly) ? Assembly.LoadFrom(assembly) : Assembly.Load(assembly);
            var appType = loaded.GetTypes().FirstOrDefault(t => typeof(ComponentApplication).IsAssignableFrom(t)
                                                                && !t.IsAbstract && t.GetConstructor(Type.EmptyTypes) != null);
            if (appType == null)
            {
                throw new ArgumentException(string.Format("{0} holds no ComponentApplication with a parameterless constructor", assembly));
            }

            var managedApp = (ComponentApplication)Activator.CreateInstance(appType);
            // The host hook is in place before the window is created, so the window can reach the host.
            app = new CApplicationNative(managedApp, eventSink);
            window = new CHostedWindowNative(managedApp, managedApp.CreateWindow(hwnd));
        }

        public int ExecuteAssembly(string assembly, string[] args)
        {
            return AppDomain.CurrentDomain.ExecuteAssemblyByName(assembly, args);
        }

        public int ExecuteAssemblyFrom(string path, string[] args)
        {
            return AppDomain.CurrentDomain.ExecuteAssembly(path, args);
        }
    }
}
