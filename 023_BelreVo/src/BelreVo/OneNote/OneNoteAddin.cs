using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using Extensibility;
using BelreVo.DPIUtils;
using BelreVo.Interop.BrowserMp;
using BelreVo.Interop.TaldeTor;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office;
using Microsoft.Office.Core;
using Microsoft.Win32;

namespace BelreVo.OneNote
{
    /// <summary>
    /// Note that Excel has requirements to be registered as its own self hosted process on Far East OSs.
    /// This is the beginnings of making that happen for office in general.
    /// http://office.microsoft.com/en-us/excel-help/allow-excel-add-ins-and-automation-servers-to-run-outside-excel-process-HA010213805.aspx
    /// http://msdn.microsoft.com/en-us/library/hh674316(VS.85).aspx
    /// </summary>
    [Guid("17a6302f-1f09-4f27-8720-e93db15ab62a")]
    [ProgId("BelreVo.OneNote.OneNoteAddin")]
    public class OneNoteAddin : IDTExtensibility2, IRibbonExtensibility
    {
        private IRNDialogHelper _irn;
        private BrowserMpInit _browserMpInit;

        private CrashHandlerWrapper _crashHandlerWrapper;

        private ITaldeTor2 _taldeTor;

        #region IDTExtensibility2 Members

        /// <summary>
        /// Creates the crash handler, dialog helper and framework monitor once per connection; the
        /// browser helper is created lazily on the first ribbon command.
        /// </summary>
        public void OnConnection(object application, ext_ConnectMode connectMode, object addInInst, ref Array custom)
        {
            _crashHandlerWrapper = new CrashHandlerWrapper();
            _irn = new IRNDialogHelper();
            _taldeTor = new TaldeTorCoClassClass();
        }

        /// <summary>
        /// Drops the COM references and forces a collection with finalizers, so the COM objects are
        /// released while OneNote unloads the add-in.
        /// </summary>
        public void OnDisconnection(ext_DisconnectMode disconnectMode, ref Array custom)
        {
            _irn = null;
            _browserMpInit = null;
            _taldeTor = null;
            _crashHandlerWrapper.Dispose();
            GC.Collect();
            GC.WaitForPendingFinalizers();
        }

        public void OnBeginShutdown(ref Array custom)
        {
        }

        public void OnStartupComplete(ref Array custom)
        {
        }

        public void OnAddInsUpdate(ref Array custom)
        {
        }

        #endregion

        #region IRibbonExtensibility Members

        /// <summary>
        /// This method declares the user interface and associates each button on it with a callback method in this class.
        /// </summary>
        /// <param name="ribbonID">The ID belonging to the OneNote Ribbon</param>
        /// <returns>The XML contents of the ribbon in NorvoTro.ribbon</returns>
        public string GetCustomUI(string ribbonID)
        {
            try
            {
                // The ribbon is shown only when the per-user registry switch is on, the
                // DisableOneNote feature is off and the IRN feature is on; otherwise an empty
                // string means no custom UI.
                if (this.OneNoteRegKeyEnabled() &&
                    !AtlasProductValidity.IsAtlasFeatureActive("DisableOneNote") &&
                    AtlasProductValidity.IsAtlasFeatureActive("IRN"))
                {
                    RETIREMENT_STATUS cks;
                    try
                    {
                        cks = this._taldeTor.CheckRetirement(false);
                    }
                    catch (Exception ex)
                    {
                        Log.Error("Failed to check current BelreVo version retirement status.", ex);
                        // A failed retirement check is treated as WARNED, so the normal ribbon
                        // still appears rather than the upgrade ribbon.
                        cks = RETIREMENT_STATUS.WARNED;
                    }

                    switch (cks)
                    {
                        // Only RETIRED swaps in the upgrade-only ribbon; every other status gets
                        // the full ribbon.
                        case RETIREMENT_STATUS.RETIRED:
                            Log.Info("FDSOCMon reports version is retired.");
                            return NorvoTro.Properties.Resources.upgradeRibbon;
                        case RETIREMENT_STATUS.NOT_RETIRED:
                        case RETIREMENT_STATUS.WARNED:
                        default:
                            Log.Info("FDSOCMon reports version is not retired.");
                            return NorvoTro.Properties.Resources.ribbon;
                    }
                }

                return "";
            }
            catch (COMException)
            {
                // A COMException from the feature checks is taken to mean the entitlement cache is
                // not available yet, so the ribbon stays hidden without showing an error dialog.
                Log.Warn("AtlasProductValidity returned an error. Make sure you login to fetch the cache.");
                return "";
            }
            catch (Exception ex)
            {
                OneNoteWindowHelper.ShowError("There was an error trying to load the ribbon. Please contact your RMS Consultant.");
                Log.Error("GetCustomUI caught an unhandled exception: ", ex);
                return "";
            }
        }

        /// <summary>
        /// This function is executed when any button or component of the ribbon is clicked.
        /// It will be executed on the same thread the OneNote UI runs on.
        /// </summary>
        /// <param name="control">The control being clicked</param>
        public void ProcessRibbonCommand(IRibbonControl control)
        {
            try
            {
                // Runs before every command, so the browser helper exists no matter which button
                // is clicked first.
                this.InitializeBrowser();
                // Each case value must match a control id in the ribbon XML; an id not listed here
                // falls through to the error dialog.
                switch (control.Id)
                {
                    case "buttonLaunchIRN":
                        this.LogUsage("IRN.AttachDlg");
                        this._irn.LaunchDialogAsync();
                        break;
                    case "buttonSelected":
                        this.LogUsage("IRN.CopySelectedTextToANote");
                        this._irn.AttachPageText(true);
                        break;
                    case "buttonPage":
                        this.LogUsage("IRN.CopyCurrentPageToANote");
                        this._irn.AttachPageText(false);
                        break;
                    case "buttonAddLink":
                        this.LogUsage("IRN.AddLinkToANote");
                        this._irn.AddLink();
                        break;
                    case "buttonAttachPDFNotebook":
                        this.LogUsage("IRN.AttachNotebook");
                        this._irn.AttachFile(Constants.OneNoteDepth.Notebook, Constants.PublishFormat.pfPDF);
                        break;
                    case "buttonAttachPDFSection":
                        this.LogUsage("IRN.AttachSection");
                        this._irn.AttachFile(Constants.OneNoteDepth.Section, Constants.PublishFormat.pfPDF);
                        break;
                    case "buttonAttachPDFPage":
                        this.LogUsage("IRN.AttachPage");
                        this._irn.AttachFile(Constants.OneNoteDepth.Page, Constants.PublishFormat.pfPDF);
                        break;
                    case "buttonUpgradeBelreVo":
                        this.upgradeBelreVo();
                        break;
                    default:
                        OneNoteWindowHelper.ShowError("An unhandled Ribbon Control ID was used in ProcessRibbonCommand.");
                        Log.Error("An unhandled Ribbon Control ID was used in ProcessRibbonCommand.");
                        break;
                }
            }
            catch (Exception ex)
            {
                OneNoteWindowHelper.ShowError("There was an error with the OneNote plugin. Please contact your RMS Consultant.");
                // Every exception is swallowed here, because this method is called from OneNote
                // across COM.
                Log.Error("Uncaught exception thrown from the OneNote plugin. Catching it so it doesn't leak over COM boundaries.", ex);
            }
        }

        #endregion

        private void LogUsage(string actionID)
        {
            var parms = new System.Collections.Generic.Dictionary<string, string>
            {
                { "APP", "OneNote" },
                { "ActionID", actionID }
            };
            Log.Usage("IRNOneNote", parms);
        }

        private void InitializeBrowser()
        {
            if (this._browserMpInit == null)
            {
                this._browserMpInit = new BrowserMpInitClass();
            }
        }

        private void upgradeBelreVo()
        {
            try
            {
                this._taldeTor.StartUpdateDialog();
            }
            catch (Exception ex)
            {
                Log.Error("Failed to start BelreVo upgrade dialog", ex);
            }
        }

        /// <summary>
        /// Loads images from referenced image files (embedded resources) listed in NorvoTro.ribbon
        /// </summary>
        /// <param name="imageName">Corresponding image name for the image</param>
        /// <returns>A stream containing the requested image</returns>
        public System.Runtime.InteropServices.ComTypes.IStream GetImage(string imageName)
        {
            // Creates the stream that is wrapped and passed back to OneNote to load the image from
            var wrapper = new MemoryStream();

            IconSize size = IconSize.Small;
            // These names get the large icon size; all other images use the small size.
            if (imageName.Equals("Notes") ||
                imageName.Equals("AttachPDF") ||
                imageName.Equals("UpdateBelreVo"))
            {
                size = IconSize.Large;
            }

            // Scales the icon size to the current DPI, so the metafile is rendered sharply rather
            // than stretched later.
            var scaledSize = DPIScaler.Scale(size);

            try
            {
                using (Bitmap bitmap = this.DrawEmfOnBitmap(imageName, scaledSize))
                {
                    bitmap.Save(wrapper, ImageFormat.Png);
                }
            }
            catch (Exception ex)
            {
                Log.Error("Unable to load NorvoTro icon image " + imageName, ex);
                // Returning null leaves the control without an image instead of failing the ribbon
                // load.
                return null;
            }

            return new CCOMStreamWrapper(wrapper);
        }

        /// <summary>
        /// Renders an embedded vector resource named like "NorvoTro.Resources.Notes.emf.emfplus"
        /// onto a bitmap of the requested size.
        /// </summary>
        private Bitmap DrawEmfOnBitmap(string imageName, Rectangle rect)
        {
            var b = new Bitmap(rect.Width, rect.Height);
            using (Stream stream =
                Assembly.GetExecutingAssembly()
                    .GetManifestResourceStream("NorvoTro.Resources." + imageName + ".emf.emfplus"))
            {
                using (var metafile = new Metafile(stream))
                {
                    using (Graphics gr = Graphics.FromImage(b))
                    {
                        // Fills the bitmap with transparent pixels before drawing, so the areas
                        // the metafile leaves unpainted stay see-through in the PNG.
                        gr.FillRectangle(new SolidBrush(Color.Transparent), new Rectangle(0, 0, b.Width, b.Height));
                        gr.DrawImage(metafile, 0, 0, b.Width, b.Height);
                        // The bitmap is returned out of the using blocks; only the stream,
                        // metafile and Graphics are disposed, and the caller owns the bitmap.
                        return b;
                    }
                }
            }
        }

        #region Registration Functions

        /// <summary>
        /// see: http://msdn.microsoft.com/en-us/library/windows/desktop/ms683856(v=vs.85).aspx
        /// Notes: Windows XP does not support a self hosted process on the far east, not sure about other unsupported operating systems.
        /// http://office.microsoft.com/en-us/excel-help/allow-excel-add-ins-and-automation-servers-to-run-outside-excel-process-HA010213805.aspx
        /// </summary>
        [ComRegisterFunction]
        public static void RegisterHKCR(Type t)
        {
            // An empty DllSurrogate value, together with the CLSID's AppID pointing back to it,
            // lets COM host this in-process server in the default surrogate process.
            using (RegistryKey keyAppIDBrace = Registry.ClassesRoot.CreateSubKey("AppID\\{" + t.GUID + "}"))
            {
                keyAppIDBrace.SetValue("DllSurrogate", string.Empty, RegistryValueKind.String);
            }
            using (RegistryKey keyCLSID = Registry.ClassesRoot.CreateSubKey("CLSID\\{" + t.GUID + "}"))
            {
                keyCLSID.SetValue("AppID", "{" + t.GUID + "}", RegistryValueKind.String);
            }
        }

        /// <summary>
        /// The unregister function blows away the values we set in RegisterFunction of HKCRsubkeys
        /// </summary>
        [ComUnregisterFunction]
        public static void UnRegisterHKCR(Type t)
        {
            // CreateSubKey opens the key if it exists; DeleteValue throws if the value is already
            // gone.
            using (RegistryKey keyAppIDBrace = Registry.ClassesRoot.CreateSubKey("AppID\\{" + t.GUID + "}"))
            {
                keyAppIDBrace.DeleteValue("DllSurrogate");
            }
            using (RegistryKey keyCLSID = Registry.ClassesRoot.CreateSubKey("CLSID\\{" + t.GUID + "}"))
            {
                keyCLSID.DeleteValue("AppID");
            }
        }

        #endregion

        /// <summary>
        /// OneNote doesn't have a reference-able interface for checking whether the add in was disabled,
        /// so the current user's setting is checked manually here.
        /// http://www.codeproject.com/Articles/18128/Custom-Tab-Ribbon-for-COM-Add-in-for-any-application
        /// </summary>
        /// <returns>True if the add in for OneNote has not been manually disabled</returns>
        private bool OneNoteRegKeyEnabled()
        {
            using (
                RegistryKey instRegKey =
                    Registry.CurrentUser.CreateSubKey(@"Software\BelreVo\Setup\Office"))
            {
                // On first run the switch is written as 1, so the add-in is enabled by default.
                if (instRegKey.GetValue("OneNote") == null)
                {
                    instRegKey.SetValue("OneNote", 1, RegistryValueKind.DWord);
                }
                // Only an explicit 0 disables the add-in; the value must be stored as a DWORD,
                // because the cast to int throws on any other type.
                if ((int)instRegKey.GetValue("OneNote") == 0)
                {
                    return false;
                }
            }

            return true;
        }
    }
}
