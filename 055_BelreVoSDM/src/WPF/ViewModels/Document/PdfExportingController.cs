/*
 * Sends the current PDF selection from the document to Excel through a DMBHO instance, choosing
 * between a table path and a text path. SendSourceImpl picks the path from the document's
 * navigation mode. In table mode, the highlighted table XML is turned into a DMTableWrapper and
 * sent with SendSourceToDestApp. In other modes, the selected text extent is converted to number
 * form for the resolved culture and sent as a link with SendXlinkSource, after which Excel is
 * activated. Both paths check OKToSendSource before sending.
 */
using System;
using BelreVo.SDM.BeldeRix;
using BelreVo.SDM.WPF.Manager;
using BelreVo.SDM.WPF.ViewModels.Specialized;
using BelreVo.SDM.WPF.ViewModels.Document;
using BelreVo.SDM.WPF.Model.Interface;
using SDMUtilities.Models;
using SDMUtilities.Utilities;
using Logger = EvtaTra.Utilities.Logger;

namespace BelreVo.SDM.WPF.ViewModels.Document
{
    public class PdfExportingController : ExportingController
    {
        private readonly DMBHO Bho;
        private readonly IPdfLinkable _pdfDocument;

        /// <summary>
        /// The document is cast to IPdfLinkable without a check, so this controller must be given a
        /// document view model that implements that interface.
        /// </summary>
        public PdfExportingController(SdmWindowViewModel sdmWindowViewModel, DocumentViewModel document, DMBHO bho) : base(sdmWindowViewModel, document)
        {
            this.Bho = bho;
            this._pdfDocument = (IPdfLinkable)document;
        }

        private void SendPdfLink(
          Lib.Models.TextExtent block,
          string newOperator,
          //The flag indicates whether to send Text Border or not. It is sent always unless user hold the "Alt" key to send pdf source using sentence border to Source Linker"
          bool allTheWay)
        {
            // Without a culture the text cannot be converted to number form, so nothing is sent
            // and only a debug message is logged.
            System.Globalization.CultureInfo cultureInfo = this.Document.ResolveCulture();
            if (cultureInfo == null)
            {
                Logger.LogDebug("Culture info was not provided, cancel the source building procedure.", (Exception)null, 3, "t:\\source\\ralromex\\SourceDocumentManager\\WPF\\Manager\\PdfExportingController.cs", 46, "SendPdfLink");
            }
            else
            {
                string processTextExtentIntoNumberForm = NumberFormatParser.ProcessTextExtentIntoNumberForm(block, AppEnvironment.Instance.SettingsViewModel.ExportNegative, cultureInfo);
                // When the formula builder should receive the source, the method returns before
                // building any link source. SendLinkSourceToExcel checks the same flag again.
                if (this.Document.SdmWindowViewModel.FormulaBuilderViewModel.ShouldSendToFormulaBuilder)
                {
                    return;
                }
                SourceWrapper pdfLinkSource = this._pdfDocument.CreatePdfSourceToSend(block, processTextExtentIntoNumberForm, this._pdfDocument.GetCurrentPdfDocDefn());
                this.SendLinkSourceToExcel(processTextExtentIntoNumberForm, newOperator, allTheWay, pdfLinkSource);
            }
        }

        /// <summary>
        /// Does nothing for a null or empty XML string, or when no table can be built from it. The
        /// usage event is logged only when a table was obtained.
        /// </summary>
        private void SendPdfSourceArea(string tableXmlString)
        {
            if (string.IsNullOrEmpty(tableXmlString))
            {
                return;
            }
            try
            {
                DMTableWrapper forPdfTable = this._pdfDocument.GetDmTableForPdfTable(tableXmlString);
                if (forPdfTable != null)
                {
                    UsageLogger.Log(SdmUsageEvent.PdfTableSent);
                    this.SendPdfSourceToDestApp(forPdfTable, new Lib.Models.TextExtent(tableXmlString));
                    // The table is cleared after it has been sent, and any exception is logged
                    // rather than passed to the caller.
                    forPdfTable.Clear();
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(string.Format("Exception: {0}", (object)ex.Message), ex, "t:\\source\\ralromex\\SourceDocumentManager\\WPF\\Manager\\PdfExportingController.cs", 84, "SendPdfSourceArea");
            }
        }

        private void SendPdfSourceToDestApp(DMTableWrapper pdfTable, Lib.Models.TextExtent block)
        {
            try
            {
                bool isPdfTableSource = true;
                SourceWrapper pdfLinkSource = this._pdfDocument.CreatePdfSourceToSend(block, string.Empty, string.Empty, isPdfTableSource, this._pdfDocument.GetCurrentPdfDocDefn());
                this.SendLinkSourceToExcel(pdfTable, pdfLinkSource);
            }
            catch (Exception ex)
            {
                Logger.LogError(ex, "t:\\source\\ralromex\\SourceDocumentManager\\WPF\\Manager\\PdfExportingController.cs", 101, "SendPdfSourceToDestApp");
            }
        }

        /// <summary>
        /// The table path creates a link style with empty text. The screen-scaling value is passed
        /// by reference starting at 0, and its value after the call is not read.
        /// </summary>
        private void SendLinkSourceToExcel(DMTableWrapper table, SourceWrapper source)
        {
            try
            {
                // ensure DM is operational before sending
                if (!this.CanSendSource()) return;

                var link_style = this.Bho.CreateLinkStyle("", false, false, false, false);
                int screenScaling = 0;
                this.Bho.SendSourceToDestApp(source, link_style, this.Document.IsInTableMode, "", ref screenScaling, table, false, false, false);
            }
            catch (Exception ex)
            {
                Logger.LogError("Failed to send table to excel", ex, "t:\\source\\ralromex\\SourceDocumentManager\\WPF\\Manager\\PdfExportingController.cs", 119, "SendLinkSourceToExcel");
            }
        }

        /// <summary>
        /// Sends the text only when the formula builder is not the target and the helper reports it
        /// is ready; Excel's window is then activated so the user sees the result.
        /// </summary>
        private void SendLinkSourceToExcel(string text, string newOperator, bool allTheWay, SourceWrapper source)
        {
            try
            {
                var link_style = this.Bho.CreateLinkStyle(text, false, false, false, false);
                if (!SdmWindowViewModel.FormulaBuilderViewModel.ShouldSendToFormulaBuilder && CanSendSource())
                {
                    Bho.SendXlinkSource(source, link_style, newOperator, allTheWay, false, 3, 0, false, false);

                    // active Excel's window
                    Bho.ActivateExcelApp();
                }
            }
            catch (Exception ex)
            {
                Logger.LogError("Failed to send text to excel", ex, "t:\\source\\ralromex\\SourceDocumentManager\\WPF\\Manager\\PdfExportingController.cs", 138, "SendLinkSourceToExcel");
            }
        }

        /// <summary>
        /// The navigation mode chooses the path: table mode sends the highlighted table area, and
        /// every other mode sends the selected text extent as a link.
        /// </summary>
        protected override void SendSourceImpl(bool allTheWay, string newOperator, bool isContext)
        {
            if (Document.CurrentNavigationMode == SDMUtilities.Models.NavigationMode.TableMode)
            {
                SendPdfSourceArea(_pdfDocument.CurrentHighlightedTableXmlString);
            }
            else
            {
                SendPdfLink(_pdfDocument.SelectedTextExtent, "", allTheWay); //usertype = "" for pdf document, for formula builder it send "" too
            }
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
