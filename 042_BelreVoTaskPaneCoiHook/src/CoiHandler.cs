/*
 * Sets up a sidebar task pane inside an Office host over COM, driven by a director object that the
 * host hands over through a write-only property. The constructor starts two background threads
 * that each parse a trivial XAML or JSON document, loading those parsers before any real use. The
 * property setter fills shared globals, creates the pane manager, optionally loads the sidebar,
 * syncs the main thread and only then marks the component ready. ProcessCommand drops every
 * command until that flag is set, then forwards IDs starting with "Sidebar." to the manager, while
 * pane visibility changes are written back to the director as a setting.
 */
using System;
using System.Globalization;
using System.IO;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Markup;
using BelreVo.Interop.CoiDirector;
using BelreVo.OiRemote.Common.Services;
using BelreVo.TaskPane.FuelService;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Manager;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office;
using Newtonsoft.Json;

namespace BelreVo.TaskPane.CoiHook
{
    /// <summary>
    /// The fixed GUID and ProgId are the identity COM clients use to create this class, so changing
    /// them breaks existing registrations.
    /// </summary>
    [Guid("76E54A10-3D17-11DF-8940-2CB455D89593"), ProgId("TPCoiHook.CoiHandler"), ComVisible(true)]
    public class CoiHandler : ICoiComponent
    {
        public CoiHandler()
        {
            // Failures are only logged, so creating the component through COM never throws from
            // here.
            try
            {
                Thread thread = new Thread(PreInitXaml);

                // WPF objects such as the UserControl parsed below must be created on an STA
                // thread, which a new thread is not by default.
                thread.SetApartmentState(ApartmentState.STA);
                thread.Start();

                // The JSON warm-up has no apartment requirement, so it runs on a plain thread.
                Thread thread2 = new Thread(PreInitJson);

                thread2.Start();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private static void PreInitJson()
        {
            try
            {
                // The result is discarded; deserializing an empty object only runs Json.NET's type
                // inspection for this call.
                JsonConvert.DeserializeObject<TempClass>("{}");
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private static void PreInitXaml()
        {
            try
            {
                InitXamlParserAsync();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private static void InitXamlParserAsync()
        {
            // The Async synchronous mode lets LoadAsync parse the markup in chunks rather than all
            // at once; the document itself is an empty UserControl.
            var initString = "<UserControl x:SynchronousMode=\"Async\" \n    xmlns=\"http://schemas.microsoft.com/winfx/2006/xaml/presentation\" \n    xmlns:x=\"http://schemas.microsoft.com/winfx/2006/xaml\"> \n</UserControl>";
            var encoding = System.Text.Encoding.ASCII;
            MemoryStream stream = new MemoryStream(encoding.GetBytes(initString));
            XamlReader xamlReader = new XamlReader();
            // The loaded object is never used and the thread ends after this call.
            xamlReader.LoadAsync(stream);
        }

        public ICoiDirectorInternal CoiDirectorInternal
        {
            set
            {
                // Declared outside the try so the finally block can still log the elapsed time
                // when a step fails.
                StopWatch stopWatch = null;
                try
                {
                    stopWatch = StopWatch.StartNew();

                    TPLogger.Info("Initializing TaskPane CoiComponent");

                    AppDomainEnvironment.FixShutdownMode();

                    // Shared services
                    ICoiDirectorInternal coiDirector = value;
                    // UpdateMenuVisibleProperty reads Globals.CoiDirector, so it must be set
                    // before the manager can raise VisibilityChanged.
                    Globals.CoiDirector = coiDirector;

                    Globals.InitializeOfficeApplication(coiDirector.Context.Application);

                    OfficeApplicationGlobals.Instance.InitializeOfficeApplicationGlobals(coiDirector.Context.Application);

                    ServiceManager.SetOfficeAppInfo(Globals.OfficeAppInfo.ShortName, Globals.OfficeAppInfo.Version);

                    SidebarSettings.UseLanguageFromSettings();

                    // Task Pane Manager as a service
                    _manager = PaneManagerFactory.GetTaskPaneManager(true);
                    // Subscribed before Load so a visibility change raised while the sidebar is
                    // being created still reaches the director.
                    _manager.VisibilityChanged += _manager_VisibilityChanged;

                    if (ReadOnlySettings.LoadSidebarOnInit)
                    {
                        _manager.Load();   // Create sidebar
                    }

                    // Synchronize our thread for THIS office app
                    MainThread.Init();

                    // Reached only if every step above succeeded; any exception leaves this false
                    // and ProcessCommand then rejects all commands.
                    _initializationComplete = true;
                }
                catch (Exception ex)
                {
                    TPLogger.Error("Error initializing TaskPane CoiComponent", ex);
                }
                finally
                {
                    try
                    {
                        string officeAppInfo = string.Empty;
                        // The name is added only if the Office application global was set, so the
                        // timing line is still logged when setup failed early.
                        if (Globals.OfficeApp is object)
                        {
                            officeAppInfo = " (" + Globals.OfficeAppInfo.Name + ")";
                        }
                        if (stopWatch is object)
                        {
                            // Log the load time
                            float loadSec = stopWatch.ElapsedMilliseconds / 1000.0f;
                            stopWatch.Stop();

                            // Load time
                            TPLogger.Info(string.Format(CultureInfo.InvariantCulture, @"Sidebar load time{1}: {0:0.0} sec", loadSec, officeAppInfo));
                            StartupTiming.LoadTime = loadSec;
                        }
                    }
                    catch
                    {
                        // This is OK
                    }
                }
            }
        }

        private void _manager_VisibilityChanged(object sender, VisibilityChangedEventArgs e)
        {
            UpdateMenuVisibleProperty(e.Visible);
        }

        private void UpdateMenuVisibleProperty(bool visible)
        {
            try
            {
                TPLogger.Debug("Setting CoiSetting Sidebar.Visible = " + visible.ToString());
                var val = (object)visible;
                // The bool is boxed because the director takes the setting value as an object.
                Globals.CoiDirector.SetSetting("Sidebar.Visible", val);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        public void ProcessCommand(ICoiEvent pEvt)
        {
            try
            {
                TPLogger.Info("Received ActionID " + pEvt.ActionID, null);

                if (!_initializationComplete)
                {
                    TPLogger.Warn("Not initialized. Cancelling command " + pEvt.ActionID, null);
                    return;
                }

                // The setter catches its own exceptions, so the manager can still be unset here
                // even when the ready flag is true.
                if (_manager is null)
                {
                    // If for some reason we didn't get a manager instance, get it now
                    _manager = PaneManagerFactory.GetTaskPaneManager();
                }

                // Anything for the sidebar is processed here
                if (pEvt.ActionID.StartsWith("Sidebar.", StringComparison.InvariantCultureIgnoreCase))
                {
                    // The prefix check ignores case, so "sidebar.Show" also matches and yields
                    // "Show"; IDs without the prefix are ignored.
                    var action = pEvt.ActionID.Substring("Sidebar.".Length);
                    // When the event carries a SidebarParam string it goes to the two-argument
                    // overload, otherwise the action alone is sent.
                    if (CoreOfficeIntegration.TryGetCoiEventPropString(pEvt, "SidebarParam", out string strParam))
                    {
                        _manager.ProcessActionID(action, strParam);
                    }
                    else
                    {
                        _manager.ProcessActionID(action);
                    }
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error("Error initializing TaskPane CoiComponent", ex);
            }
        }

        private bool _initializationComplete;
        private PaneManager _manager;

        /// <summary>
        /// Exists only as the target type for the JSON warm-up.
        /// </summary>
        public class TempClass
        {
            public string A { get; set; }
        }
    }
}
