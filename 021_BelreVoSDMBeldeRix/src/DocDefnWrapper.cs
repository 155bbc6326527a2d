/*
 * Wraps an iDocDefn created new from an unlocked library object, forwarding document name, URL,
 * identity and PDF-loading calls to it. FdsSerial, FdsUsername and SourceApp can only be written.
 */
using System;
using System.Collections;
using DMLinkLibB;
using SDMUtilities.Models;

namespace BelreVo.SDM.BeldeRix
{
    public class DocDefnWrapper : IDisposable
    {
        /// <summary>
        /// Internal and assignable so SourceWrapper can swap in the definition already held by a
        /// source; Dispose sets it to null.
        /// </summary>
        internal iDocDefn DocDefn;

        public DocDefnWrapper()
        {
            var linkLibWrapper = new LinkLibWrapper();
            DocDefn = linkLibWrapper.LinkLibPublic.NewDocDefn();
        }

        public string FdsDocName
        {
            get => DocDefn.FdsDocName;
            set => DocDefn.FdsDocName = value;
        }

        public string FdsDocUrl
        {
            get => DocDefn.FdsDocUrl;
            set => DocDefn.FdsDocUrl = value;
        }

        public string FdsSerial
        {
            set => DocDefn.FdsSerial = value;
        }

        public string FdsUsername
        {
            set => DocDefn.FdsUsername = value;
        }

        public SdmSourceApp SourceApp
        {
            // Plain enum cast, so values are matched by underlying number.
            set => DocDefn.SourceApp = (iLinkLibConst.dmSourceApp)value;
        }

        public string ID => DocDefn.ID;

        public void LoadFromPDFDoc(string loc, string docStart, int docSize, int fileSize)
        {
            DocDefn.LoadFromPDFDoc(loc, docStart, docSize, fileSize);
        }

        public IEnumerable PossibleDocLocations()
        {
            return DocDefn.PossibleDocLocations();
        }

        public void Dispose()
        {
            DocDefn = null;
        }
    }
}
