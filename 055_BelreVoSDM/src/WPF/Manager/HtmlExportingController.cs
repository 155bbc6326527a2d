/*
 * Hands each export step for HTML documents to the DMBHO passed to the constructor: the send
 * check, the export itself (given the current Document) and Excel activation. Because
 * ActivateExcelApp is overridden, the base class's settings check and window lookup do not run for
 * this controller.
 */
using EvtaTra.Utilities;
using BelreVo.SDM.WPF.ViewModels.Document;
using BelreVo.SDM.WPF.ViewModels.Specialized;
using BelreVo.SDM.Lib.Models;
using BelreVo.SDM.BeldeRix;

namespace BelreVo.SDM.WPF.Manager
{
    public class HtmlExportingController : ExportingController
    {
        private readonly DMBHO Bho;

        public HtmlExportingController(SdmWindowViewModel sdmWindowViewModel, DocumentViewModel document, DMBHO bho)
            : base(sdmWindowViewModel, document)
        {
            Bho = bho;
        }

        protected override void SendSourceImpl(bool allTheWay, string newOperator, bool isContext)
        {
            Bho.SendSource(newOperator, allTheWay, isContext, Document);
        }

        protected override bool CanSendSource()
        {
            return Bho.OKToSendSource();
        }
        
        protected override void ActivateExcelApp()
        {
            Bho.ActivateExcelApp();
        }
    }
}
