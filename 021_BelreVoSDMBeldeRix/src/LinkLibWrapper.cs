/*
 * Obtains an unlocked DMLinkLibB.iLinkLibPublic at construction and exposes its settings, its
 * source and linked-part factories, its source-app checks and window activation. The other
 * wrappers in this namespace each construct their own instance just to reach LinkLibPublic and
 * create tables, document definitions or sources. It also implements IStringSettingsStorage by
 * routing SetSetting and GetSetting to the basic-setting calls.
 */
using System;
using EvtaTra.Utilities;
using DMUtilities;
using SDMUtilities.Models;

namespace BelreVo.SDM.BeldeRix
{
    public class LinkLibWrapper : IDisposable, IStringSettingsStorage
    {
        private readonly DMLinkLibB.iLinkLibPublic _linkLibPublic;
        /// <summary>
        /// Cache used by UnlockedLinkLibPublic. Only the constructor calls that method, so each
        /// wrapper instance unlocks its own library object.
        /// </summary>
        private DMLinkLibB.iLinkLibPublic _llpUnlocked;

        public LinkLibWrapper()
        {
            // Initialize the private _linkLibPublic.
            _linkLibPublic = UnlockedLinkLibPublic();
        }

        internal DMLinkLibB.iLinkLibPublic LinkLibPublic => _linkLibPublic;

        public string AdjustmentXL
        {
            get => LinkLibPublic.AdjustmentXL;
            set => LinkLibPublic.AdjustmentXL = value;
        }

        public string Factor
        {
            get => LinkLibPublic.Factor;
            set => LinkLibPublic.Factor = value;
        }

        public short ActivateTargetAppOnExport
        {
            get => LinkLibPublic.ActivateTargetAppOnExport;
            set => LinkLibPublic.ActivateTargetAppOnExport = value;
        }

        public bool MoveDownXL
        {
            get => LinkLibPublic.MoveDownXL;
            set => LinkLibPublic.MoveDownXL = value;
        }

        public string GetBasicSetting(string name, string value)
        {
            return LinkLibPublic.GetBasicSetting(name, value);
        }

        public void SetBasicSetting(string vName, string vValue)
        {
            LinkLibPublic.SetBasicSetting(vName, vValue);
        }

        /// <summary>
        ///     Create a LinkedPart wrapping SourceWrapper, which can be passed to the excel add in for automatic update
        /// </summary>
        /// <param name="sourceObj"></param>
        /// <param name="currentValue"></param>
        /// <param name="instance"></param>
        /// <example>You may look at SDM.DM4Mac.ExcelRef.LinkedPart.VarFromLinkedParts(cparts, key)</example>
        public object NewLinkedPart(SourceWrapper sourceObj, object currentValue, int instance)
        {
            var source = sourceObj;
            // Returns null for a null source instead of calling the library; otherwise it passes
            // the source's iSource.
            return source == null ? null : LinkLibPublic.NewLinkedPart(source.LinkSource, currentValue, instance);
        }

        public object VarFromLinkedParts(System.Collections.IEnumerable linkedParts, string key, bool unicodeReadable, bool ignoreStored)
        {
            // The as cast gives null when linkedParts is any type other than CompatibleCollection,
            // and that null is passed to the library as is.
            var collection = linkedParts as CompatibleCollection;
            return LinkLibPublic.VarFromLinkedParts(collection, key, unicodeReadable, ignoreStored);
        }

        /// <summary>
        ///     Returns OLE instance of excel
        /// </summary>
        public object XLCOMObj()
        {
            // Creates a new application connection on every call and returns its Excel object.
            return LinkLibPublic.NewAppConn().XLCOMObj();
        }

        public bool IsFdstpSourceApp(SdmSourceApp sourceApp)
        {
            return LinkLibPublic.IsFdstpSourceApp((DMLinkLibB.iLinkLibConst.dmSourceApp)sourceApp);
        }

        public bool IsSrcDocMgrOnlineApp(SdmSourceApp sourceApp)
        {
            return LinkLibPublic.IsSrcDocMgrOnlineApp((DMLinkLibB.iLinkLibConst.dmSourceApp)sourceApp);
        }

        public SourceWrapper NewSourceFromXML(string xmlString, string decryptionKey, bool unicodeReadable)
        {
            // The parameterless SourceWrapper constructor already creates an iSource, which is
            // replaced here by the one parsed from the XML.
            var source = new SourceWrapper();
            DMLinkLibB.iSource temp = LinkLibPublic.NewSourceFromXML(xmlString, decryptionKey, unicodeReadable);
            source.LinkSource = temp;
            return source;
        }

        /// <summary>
        ///     For example:
        ///     xlinkOptions.chkSrcDocMgrSettings.Checked = this.LinkLibPublic.IsSrcDocMgrPdfApp((FNSourceApp)this.SourceApp);
        ///     SrcDocMgrOn = this.LinkLibPublic.IsSrcDocMgrApp(true);
        ///     this.dmbho.SrcDocMgrLinkNavigator = (ISrcDocMgrLinkNavigator)new DMLinkNavigator(this);
        /// </summary>
        public bool IsSrcDocMgrPdfApp(SdmSourceApp vSourceApp)
        {
            return LinkLibPublic.IsSrcDocMgrPdfApp((DMLinkLibB.iLinkLibConst.dmSourceApp)vSourceApp);
        }

        public void DMActivateWindow(IntPtr handleWindow)
        {
            // A zero handle is only logged and no activation is attempted; a non-zero handle is
            // narrowed to int for the library call.
            if (handleWindow != IntPtr.Zero)
            {
                LinkLibPublic.DMActivateWindow(handleWindow.ToInt32());
            }
            else
            {
                Logger.LogInfo("Trying to activate Excel with invalid HWnd.");
            }
        }

        /// <summary>
        ///     Will return object to unlocked library, which one must before acccess any properties
        /// </summary>
        /// <returns></returns>
        private DMLinkLibB.iLinkLibPublic UnlockedLinkLibPublic()
        {
            // Returns the cached object when one exists, so the unlock sequence below runs only
            // when the cache is empty.
            if (_llpUnlocked != null)
            {
                return _llpUnlocked;
            }

            _llpUnlocked = new DMLinkLibB.iLinkLibPublic();
            bool lX = false;

            // Order matters here, Multiple attempts using lvalue X is indeed necessary...
            _llpUnlocked.NewPublic(ref lX);
            // Both calls share the same lX variable, so the second call receives whatever value
            // the first left in it.
            _llpUnlocked.NewPublic(ref lX);

            return _llpUnlocked;
        }

        public void Dispose()
        {
            // Clears only the cache. The readonly _linkLibPublic keeps its reference, so
            // LinkLibPublic still returns the same object after Dispose.
            _llpUnlocked = null;
        }

        public void SetSetting(string key, string value)
        {
            SetBasicSetting(key, value);
        }

        public string GetSetting(string key, string defaultValue = "")
        {
            // defaultValue is passed as the second argument of GetBasicSetting, as an empty string
            // when omitted.
            return GetBasicSetting(key, defaultValue);
        }
    }
}
