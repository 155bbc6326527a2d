using System;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using BelreVo.Interop.CoiDirector;
using BelreVo.Utilities.Atlas;
using System.Collections.Generic;

namespace BelreVo.CoiDotNetEnvironment.CoiHook
{
    /// <summary>
    /// A COI Component that initializes WinForms message processing
    /// </summary>
    [ComVisible(true)]   // COI requires all objects it manages be marked as 'ComVisible' for interop
    [Guid("D10A02FC-B686-4045-A4AA-DE24A1E175D4")]  // COI will need a unique GUID to identify this object
    [ProgId("Coi.NetEnvironment")]    // COI will use this as a key into HookKeys of the Workstation registry and to instantiate the object

    public class CoiHandler : ICoiComponent  // We inherit from ICoiComponent as required by the COI Framework
    {


        private static object _initializationLock = new object();
        private static bool _isInitialized = false;

        public ICoiDirectorInternal CoiDirectorInternal
        {
            set
            {
                // This is where COI will give us a reference to it's director interace for additional services. (not used here)
            }
        }

        private static void DummyMethod(object sender, EventArgs e)
        {
            // Action tossed away by Application.Idle
            // Used to kick an empty message loop
        }

        public void ProcessCommand(ICoiEvent coiEvent)   // Our COI Event Handler
        {
            // Trap COI Events with a Try block
            // COI is not currently capable of trapping our .NET Exceptions and will crash.
            try
            {
                // Only this action ID does anything; every other event returns at once without
                // touching the lock.
                if (!coiEvent.ActionID.Equals("PreInit.InitializeWinForms"))  // Trap This Action...
                    return;   // ignore all other coi events

                lock (_initializationLock)
                {
                    // Checked inside the lock so two threads raising the event together prime the
                    // loop just once per process; both fields are static.
                    if (_isInitialized)
                        return;

                    // When the setting is missing or unreadable the default of false selects the
                    // Idle path.
                    if (RegistryHelper.GetRegistryBoolSetting("OfficeIntegration", "WinformInitDoEvents", false))
                    {
                        Log.Usage("WinformInitDoEvents", new Dictionary<string, string>());
                        Application.DoEvents();
                    }
                    else
                    {
                        Log.Usage("WinformInitIdle", new Dictionary<string, string>());
                        Application.Idle += DummyMethod;
                        // Subscribing and at once unsubscribing with the same static handler
                        // leaves no lasting handler behind; a handler still attached to the static
                        // Idle event would stay referenced and keep firing.
                        Application.Idle -= DummyMethod;
                    }

                    // The flag is set only after the chosen path finishes without throwing, so an
                    // exception leaves it false and a later event retries.
                    _isInitialized = true;
                }
            }

            catch (Exception ex)    // A standard COI Component should not fail, and is required to have an exception handler.
            {
                //  With COI the atlas logger is the standard reporting location.
                Log.Error("Unable to process action: " + coiEvent.ActionID, ex);
            }
        }
    }
}
