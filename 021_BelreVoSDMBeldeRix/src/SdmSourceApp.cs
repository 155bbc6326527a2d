using DMLinkLibB;

namespace BelreVo.SDM.BeldeRix
{
    /// <summary>
    ///     The source application of a link, as the document manager names it. Each value is the
    ///     link library's own (iLinkLibConst.dmSourceApp), so the wrappers hand it on unchanged.
    /// </summary>
    public enum SdmSourceApp
    {
        Unknown = 0,
        AlvatecLogic = iLinkLibConst.dmSourceApp.dmSourceAppIE,
        FDSVBA = iLinkLibConst.dmSourceApp.dmSourceAppAdobe,
        Html = iLinkLibConst.dmSourceApp.dmSourceAppDocMgrHtml,
        FDS = iLinkLibConst.dmSourceApp.dmSrcPDFX,
        FNSourceAppPDFLink = iLinkLibConst.dmSourceApp.dmSourceAppDocMgrPdf,
        FNSourceAppPDFLinkOnline = iLinkLibConst.dmSourceApp.dmSourceAppDocMgrPdfOnline
    }
}
