/*
 * Opens the chart editor for COM callers: each IJagEditor request builds JagArgs and shows a
 * JagForm owned by the Office window and centered over it. When the host is not named Microsoft
 * Excel the form is a modal dialog and its result is returned directly. In Excel it runs modeless
 * and the result goes back through a CoiDirector action when the form closes. A static flag marks
 * an open modeless insert or edit, and while it is set further edit requests return null.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using BelreVo.Fuel.Jag;
using BelreVo.Interop.CoiDirector;
using BelreVo.Interop.Jag;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office;
using Application = System.Windows.Application;

namespace BelreVo.Fuel.Jag
{
    /// <summary>
    /// Registered for COM under the ProgID Jag.Main with an automatic dispatch interface, so
    /// late-bound callers can create it; the session flag is static, so every instance shares it.
    /// </summary>
    [ClassInterface(ClassInterfaceType.AutoDispatch)]
    [ProgId("Jag.Main")]
    [ComVisible(true)]
    [Guid("A2EF0B9F-0FE6-4D1F-BCAB-49A637BE9542")]
    public class Main :
        IJagEditor
    {
        /// <summary>
        /// Used to keep track of whether we're in the middle of an interactive ActiveGraph session
        /// launched from Excel alone
        /// </summary>
        private static bool _isModelessInsertOrEditInProgress;

        /// <summary>
        /// Picks Insert when the XML text contains MODE=INSERT anywhere and Edit otherwise, then
        /// returns whatever OutputString holds once LaunchJag returns; a null chartXml or any
        /// launch error is logged and yields an empty string.
        /// </summary>
        private string EditActiveGraphImpl(string chartXml)
        {
            try
            {
                var args = new JagArgs(chartXml.Contains("MODE=INSERT") ? Operation.Insert : Operation.Edit, chartXml);
                LaunchJag(args);
                return args.OutputString;
            }
            catch (Exception e)
            {
                OfficeLogger.Error(e);
                return string.Empty;
            }
        }

        private static void LaunchJag(JagArgs args)
        {
            // Starts the BrowserLoad metric; a metric that is still running is stopped and
            // recorded first.
            JagStartupTimer.Singleton.StartTiming("BrowserLoad");

            var form = new JagForm(args);
            WindowWrapper window = GetOfficeWindow();

            switch (args.LaunchMode)
            {
                case Operation.Insert:
                case Operation.Edit:
                case Operation.StylesetManager:
                    ShowActiveGraphInCorrectMode(form, args, window);
                    break;
                default:
                    throw new ArgumentOutOfRangeException();
            }
        }

        /// <param name="win">form being centered over parent</param>
        /// <param name="parent">parent Excel window</param>
        /// <param name="width">width of form (with padding)</param>
        /// <param name="height">heght of form (with padding)</param>
        private static void CenterWindow(JagForm win, WindowWrapper parent, float width, float height)
        {
            // Scales the padded size by DPI/96 before centering; at 144 DPI, 765 x 844 becomes
            // 1147.5 x 1266.
            JagUtilities.ConvertToDpiEquivalent(ref width, ref height, win);
            JagUtilities.Coordinates coords = JagUtilities.GetCenterWindowCoordinates(
                width,
                height,
                parent.Handle);

            // Null only when the parent handle is zero, and the form then keeps its default
            // position; if GetWindowRect fails the coordinates stay 0,0.
            if (coords != null)
            {
                win.Left = coords.Left;
                win.Top = coords.Top;
            }
        }

        private static void ShowActiveGraphInCorrectMode(JagForm win, JagArgs args, WindowWrapper parent)
        {
            // True when the host's name is anything other than Microsoft Excel; that case runs the
            // form as a modal dialog, while Excel takes the modeless path below.
            bool isExcel = ((dynamic)OfficeApplication.GetMicrosoftApplication()).Name != "Microsoft Excel";
            
            CenterWindow(win, parent, 765f, 844f);

            if (isExcel)
            {
                win.ShowDialog(parent);
                if (!args.WasOkPressed)
                {
                    // Important for correct EG behavior when canceling an insert/edit
                    args.OutputString = null;
                }
       
                WinApi.SetFocus(parent.Handle);
            }
            else
            {
                if (args.LaunchMode == Operation.StylesetManager)
                {
                    win.Closed += (o, e) => WinApi.SetFocus(parent.Handle);
                }
                else
                {
                    // Show returns at once, so modeless insert and edit deliver their result from
                    // the Closed handler; the flag blocks new edit requests until then.
                    win.Closed += (o, e) => OnDialogSessionCompleted(args, parent);
                    _isModelessInsertOrEditInProgress = true;
                }
                // Also clears the in-progress flag when the form's window handle is destroyed,
                // independent of the Closed handler.
                win.HandleDestroyed += (o, e) => OnJagHandleDestroyed();
                win.Show(parent);
            }
        }

        /// <summary>
        /// Handle a JagForm HandleDestroyed event, which in modeless flows occurs when FormManager.RequestClose has
        /// been called
        /// </summary>
        private static void OnJagHandleDestroyed()
        {
            try
            {
                _isModelessInsertOrEditInProgress = false;
            }
            catch (Exception e)
            {
                OfficeLogger.Error(e);
            }
        }

        private static void OnDialogSessionCompleted(JagArgs args, WindowWrapper parent)
        {
            try
            {
                // An OK with no output is only logged: nothing is submitted, so the caller gets no
                // result for this session.
                if (args.WasOkPressed && string.IsNullOrEmpty(args.OutputString))
                {
                    Log.Error("Output string is empty when we need a result");
                }
                else
                {
                    // This is a COI to AG with the results of user interaction with the modal
                    var coiDirector = Microsoft.VisualBasic.Interaction.CreateObject("BelreVo.CoiDirector") as ICoiDirectorInternal;

                    if (coiDirector == null)
                    {
                        // This is a disaster scenario. So an exception.
                        throw new ApplicationException("Could not obtain CoiDirector reference");
                    }

                    // Cancel is reported as the literal text User Cancel in RETURN_VALUE instead
                    // of chart XML.
                    string retValue = args.WasOkPressed ? args.OutputString : "User Cancel";
                    CoreOfficeIntegration.SubmitAction(coiDirector,
                        "Graph.ReturnChartDlgResults",
                        true,
                        new System.Collections.Generic.Dictionary<string, object>() { { "RETURN_VALUE", retValue } });
                }

                WinApi.SetFocus(parent.Handle);
            }
            catch(Exception e)
            {
                Log.Error("Error while ActiveGraph session completing", e);
            }
            finally
            {
                // Runs after success, a skipped submission or a failure alike, so a failed handoff
                // still allows the next edit request.
                _isModelessInsertOrEditInProgress = false;
            }
        }

        private static WindowWrapper GetOfficeWindow()
        {
            try
            {
                return new WindowWrapper(OfficeApplication.New().Hwnd);
            }
            catch (Exception e)
            {
                OfficeLogger.Error(e);
                return null;
            }
        }


        #region IJAG
        string IJagEditor.EditActiveGraphMin(string chartXml)
        {
            // With StylesetModeOnly set in the registry, every edit request opens the styleset
            // manager instead and returns null.
            if (JagSettings.StylesetModeOnly)
            {
                ((IJagEditor)this).LaunchStylesetManager();
                return null;
            }

            // While a modeless session is open, further requests return null rather than opening a
            // second form.
            if (_isModelessInsertOrEditInProgress)
            {
                return null;
            }
            
            return EditActiveGraphImpl(chartXml);
        }


        void IJagEditor.LaunchStylesetManager()
        {
            try
            {
                // Errors are logged rather than passed back to the COM caller.
                LaunchJag(new JagArgs(Operation.StylesetManager));
            }
            catch (Exception e)
            {
                OfficeLogger.Error(e);
            }
        }

        bool IJagEditor.InModelessInsertOrEdit()
        {
            return _isModelessInsertOrEditInProgress;
        }
        #endregion


        /// <summary>
        /// A simple wrapper class for the incoming HWND
        /// </summary>
        private class WindowWrapper : IWin32Window
        {
            private readonly IntPtr _hwnd;

            public WindowWrapper(IntPtr handle)
            {
                _hwnd = handle;
            }

            public IntPtr Handle
            {
                get { return _hwnd; }
            }
        }
    }
}
