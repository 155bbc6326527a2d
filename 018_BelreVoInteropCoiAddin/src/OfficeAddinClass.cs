// Managed implementation of 018's coclass OfficeAddinClass: the program's add-in as Office loads it
// (ProgId BelreVo.OfficeAddin.1). Connected by Office, it creates the COI director, hands Office the
// ribbon of 031 for the running application, and turns the ribbon's callbacks into events for the
// director and into its own outgoing events.
using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.Xml.Linq;
using BelreVo.Interop.CoiEvent;
using BelreVo.Office.MenuResource;
using Extensibility;
using Microsoft.Office.Core;

namespace BelreVo.Interop.CoiAddin
{
    [ComVisible(true), ProgId("BelreVo.OfficeAddin.1")]
    public partial class OfficeAddinClass : IDTExtensibility2, IRibbonExtensibility, ICustomTaskPaneConsumer
    {
        /// <summary>
        /// Name of the event property that carries the clicked control's tag.
        /// </summary>
        public const string ButtonTagProperty = "BUTTON_TAG";

        private CoiDirectorClass _director;
        private IRibbonUI _ribbon;

        #region IDTExtensibility2

        public void OnConnection(object Application, ext_ConnectMode ConnectMode, object AddInInst, ref Array custom)
        {
            _director = new CoiDirectorClass();
            _director.Connect(Application, this);
        }

        public void OnDisconnection(ext_DisconnectMode RemoveMode, ref Array custom)
        {
            _director?.Disconnect();
            _director = null;
        }

        public void OnAddInsUpdate(ref Array custom)
        {
        }

        public void OnStartupComplete(ref Array custom)
        {
            _director?.OnStartupComplete();
        }

        public void OnBeginShutdown(ref Array custom)
        {
        }

        #endregion

        /// <summary>
        /// The customUI that the ribbon of 031, pruned for the user and this Office version, holds
        /// for the running application; empty when it has none.
        /// </summary>
        public string GetCustomUI(string RibbonID)
        {
            var menus = new OfficeMenuResourceManagerWrapper().GetOfficeRibbonXml(GetOfficeVersion().ToString());
            var customUI = string.IsNullOrEmpty(menus) ? null : XDocument.Parse(menus).Root.Elements()
                .FirstOrDefault(ui => (string)ui.Attribute("application") == CoiDirectorClass.Application);
            if (customUI == null)
            {
                return "";
            }
            customUI.Attribute("application").Remove();
            return customUI.ToString();
        }

        /// <summary>
        /// Asks the ribbon to call this control's callbacks again.
        /// </summary>
        internal void InvalidateControl(string controlId)
        {
            _ribbon?.InvalidateControl(controlId);
        }

        public virtual partial ICoiDirector GetCoiDirector() => _director;

        /// <summary>
        /// A click becomes an event whose ActionID is the control's id, carrying its tag, and goes
        /// through the director's queue, which checks it against the user's action map.
        /// </summary>
        public virtual partial void CoiButtonClicked(object pRibbonControl, bool flipVal)
        {
            var control = (IRibbonControl)pRibbonControl;
            OnCoiButtonClicked?.Invoke(pRibbonControl);
            var coiEvent = new CoiEventImplClass { ActionID = control.Id };
            if (!string.IsNullOrEmpty(control.Tag))
            {
                coiEvent.SetProperty(ButtonTagProperty, control.Tag);
            }
            _director?.SubmitEvent(coiEvent);
        }

        public virtual partial stdole.IPictureDisp CoiLoadOffice12Images(string pImgId) => OnLoadImages?.Invoke(pImgId);

        public virtual partial void CoiOnRibbonLoad(object pRibbonUI) => _ribbon = (IRibbonUI)pRibbonUI;

        public virtual partial void RepurposedCommandHandler(object pRibbonControl, ref object cancelDefault) =>
            OnRepurposedCommand?.Invoke(pRibbonControl, ref cancelDefault);

        /// <summary>
        /// The major version of the running Office, e.g. 16 for "16.0".
        /// </summary>
        public virtual partial int GetOfficeVersion() => int.Parse(_director.Context.AppVersion.Split('.')[0]);

        // The ribbon's dynamic callbacks answer from the director's COI settings: first the setting
        // "<id>.<what>" (e.g. "FDSLIVE.Pause.Label"), then the setting the control's tag names.
        public virtual partial string GetDescription(object pControl) => Text(pControl, "Description");
        public virtual partial bool GetEnabled(object pControl) => Flag(pControl, "Enabled", true);
        public virtual partial stdole.IPictureDisp GetImage(object pControl) => Picture(pControl, "Image");
        public virtual partial stdole.IPictureDisp GetColorSwatch(object pControl) => Picture(pControl, "ColorSwatch");
        public virtual partial string GetImageMso(object pControl) => Text(pControl, "ImageMso");
        public virtual partial string GetKeytip(object pControl) => Text(pControl, "Keytip");
        public virtual partial string GetLabel(object pControl) => Text(pControl, "Label");
        public virtual partial bool GetPressed(object pControl) => Flag(pControl, "Pressed", false);
        public virtual partial string GetScreentip(object pRibbonControl) => Text(pRibbonControl, "Screentip");
        public virtual partial bool GetShowImage(object pControl) => Flag(pControl, "ShowImage", true);
        public virtual partial bool GetShowLabel(object pControl) => Flag(pControl, "ShowLabel", true);
        public virtual partial string GetSupertip(object pControl) => Text(pControl, "Supertip");
        public virtual partial string GetText(object pControl) => Text(pControl, "Text");
        public virtual partial string GetTitle(object pControl) => Text(pControl, "Title");
        public virtual partial bool GetVisible(object pControl) => Flag(pControl, "Visible", true);
        public virtual partial string GetContent(object pControl) => Text(pControl, "Content");

        public virtual partial void WordCommandEventTrigger(WordEventTrigger trigger) => OnWordCommandEvent?.Invoke(trigger);

        /// <summary>
        /// The task pane factory Office handed the add-in: one for the process, so every instance
        /// answers it, as every director acts on the one session.
        /// </summary>
        private static ICTPFactory _customTaskPaneFactory;

        public void CTPFactoryAvailable(ICTPFactory CTPFactoryInst) => _customTaskPaneFactory = CTPFactoryInst;

        public virtual partial object GetCustomTaskPaneFactory() => _customTaskPaneFactory;

        private object Setting(object control, string what)
        {
            var ribbonControl = (IRibbonControl)control;
            return _director?.GetSetting(ribbonControl.Id + "." + what)
                ?? (string.IsNullOrEmpty(ribbonControl.Tag) ? null : _director?.GetSetting(ribbonControl.Tag));
        }

        private string Text(object control, string what) => Setting(control, what)?.ToString() ?? "";

        private bool Flag(object control, string what, bool byDefault)
        {
            var value = Setting(control, what);
            return value == null ? byDefault : Convert.ToBoolean(value);
        }

        /// <summary>
        /// The picture that the handlers of OnLoadImages give for the image the setting names.
        /// </summary>
        private stdole.IPictureDisp Picture(object control, string what)
        {
            var name = Setting(control, what)?.ToString();
            return name == null ? null : OnLoadImages?.Invoke(name);
        }
    }
}
