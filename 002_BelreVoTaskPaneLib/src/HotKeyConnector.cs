using System;
using DMFactory;
using DMInterfaces;

namespace BelreVo.TaskPane.Lib
{
    /// <summary>
    /// Connects the sidebar to the DM hot key engine (DMFactory's hot key controller): the sidebar
    /// subscribes as a product, and the engine hands it the action IDs of its hot keys, which come
    /// out as HotKeyAction. Without the engine the connector does nothing.
    /// </summary>
    public class HotKeyConnector : IHotKeyConnector, IHotKeyHandler
    {
        public delegate void HotKeyEventHandler(string actionID);

        public event HotKeyEventHandler HotKeyAction;

        private const string ProductCodeName = "Sidebar";
        private const string FriendlyName = "BelreVo Sidebar";

        private readonly IHotKeyController _controller;
        private IntPtr _formHWnd;

        public HotKeyConnector(IntPtr appHWnd)
        {
            _controller = Factory.GetHotKeyController();
            if (_controller == null)
            {
                TPLogger.Info("No hot key engine: the sidebar's hot keys are off");
                return;
            }

            AddWindowForDMHotkeys(appHWnd);
        }

        /// <summary>
        /// The window that owns the hot key manager.
        /// </summary>
        public IntPtr FormHWnd { set { _formHWnd = value; } }

        public void ShowHotKeyManager()
        {
            _controller?.ShowHotKeyManager(_formHWnd.ToInt64());
        }

        /// <summary>
        /// The engine takes the sidebar's hot keys in this window.
        /// </summary>
        public void AddWindowForDMHotkeys(IntPtr hWnd)
        {
            try
            {
                _controller?.Subscribe(ProductCodeName, FriendlyName, this, hWnd.ToInt32());
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        public void Dispose()
        {
            HotKeyAction = null;
        }

        #region IHotKeyHandler: the engine's calls to the sidebar

        public string DMProductName => ProductCodeName;

        public string OfficeVersion => Globals.OfficeAppInfo?.Version;

        /// <summary>
        /// A hot key of the sidebar was pressed.
        /// </summary>
        public bool SubmitHotKeyEvent(string vActionID)
        {
            var handler = HotKeyAction;
            if (handler == null)
                return false;
            handler(vActionID);
            return true;
        }

        // The sidebar has no samples, macros or settings of its own in the engine.
        public string SamplesFileFullName() => string.Empty;
        public void UpdateExamplesFile(bool keys) { }
        public void ShowSample(string rangeName) { }
        public void UpdateUserSettings() { }
        public void UpdateXmlAutoColorSettings() { }
        public void DisplayKeyArray(ref object vKeyArray) { }
        public void DisplayMacroArray(ref object vMacroArray) { }
        public void DisplayHotKeyArray(ref object vHotKeyArray) { }
        public string GetMenuID(bool vButtonOnly) => string.Empty;
        public void UpdateCtrlEnter(bool vCtrlEnter, bool vCtrlShiftEnter) { }
        public bool RunMacro(string vMacroIndex, string vMacroType) => false;
        public bool RunMacroByActionID(string vActionID, string vMacroPermanentName, string vMacroType) => SubmitHotKeyEvent(vActionID);
        public bool CheckResourceFromApp(string vResource) => false;
        public bool DoDMPasteIfNecessary() => false;

        #endregion
    }
}
