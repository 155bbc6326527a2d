/*
 * Sends the current selection of an HTML-based document view to Excel through the link library's
 * COM object, taking a table path or a text path depending on the document's navigation mode. The
 * table path deserializes the selection JSON into rows of cell definitions, builds an iDMTable
 * cell by cell, tidies it and asks Excel to fill an area from it. The text path builds a source
 * link and a number-style guess for the selected text and tries one update. When Excel reports an
 * occupied target, a setting or a dialog picks the transfer option and the update is retried once.
 * Both paths log exceptions instead of throwing, then activate Excel.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Globalization;

using BelreVo.SDM.WPF.ViewModels.Document;
using BelreVo.SDM.WPF.ViewModels.Specialized;
using BelreVo.SDM.WPF.Model.General;
using DMVBLibB;
using DMLinkLibB;
using EvtaTra.Utilities;
using Newtonsoft.Json;
using SDMUtilities.Models;
using SDMUtilities.Utilities;
using SDMUtilities;

namespace BelreVo.SDM.WPF.Manager {
    internal class CefHtmlExportingController : ExportingController {
        public CefHtmlExportingController(SdmWindowViewModel sdmWindowViewModel, DocumentViewModel document) : base(sdmWindowViewModel, document) {
        }

        /// <summary>
        /// Navigation modes other than Table and Text send nothing; allTheWay is not read here.
        /// </summary>
        protected override void SendSourceImpl(bool allTheWay, string newOperator, bool isContext) {
            switch (Document.CurrentNavigationMode) {
                case NavigationMode.Table:
                    SendTable();
                    break;

                case NavigationMode.Text:
                    SendText(newOperator, isContext);
                    break;
            }
        }

        /// <summary>
        /// Builds a style from the text and returns it through GetVar. The checks run in order
        /// year, date, then number, so a year never gets the date type. When tryToStyleAsDate is
        /// false, every check is skipped, not only the date ones, and a plain style is returned.
        /// </summary>
        private object CreateLinkStyle(string innerText, bool tryToStyleAsDate = true) {
            iDMStyle link = new iDMStyle();
            iString _iString = new iString();
            iLinkLibPublic _iLinkLib = new iLinkLibPublic();
            if (tryToStyleAsDate) {
                if (_iString.IsYear(innerText)) {
                    link.IsNumeric_Renamed = true;
                    link.NumberType = iDMStyle.dmStyleNumberType.dmStyleNumberTypeYear;
                } else if (_iLinkLib.iParseLib().IsValidDate(innerText)) {
                    link.IsNumeric_Renamed = true;
                    link.NumberType = iDMStyle.dmStyleNumberType.dmStyleNumberTypeDate;
                } else {
                    string fixedNumberText = "", decoratedText = "";
                    // Decimal places come from the raw text, counted by NumDecimals, not from the
                    // parser's fixed text.
                    if (_iLinkLib.iParseLib().IsValidNumber(innerText, ref fixedNumberText, ref decoratedText, link)) {
                        link.IsNumeric_Renamed = true;
                        link.DecimalPlaces = _iString.NumDecimals(innerText);
                    }
                    // Currency and percent only refine text the parser already accepted as a
                    // number. Text that both starts with a currency symbol and ends with '%' gets
                    // currency, because that check runs first.
                    if (link.IsNumeric_Renamed) {
                        if (startWithValidCurrencyValue(innerText)) {
                            link.NumberType = iDMStyle.dmStyleNumberType.dmStyleNumberTypeCurrency;
                        } else if (endWithPercentageMark(innerText)) {
                            link.NumberType = iDMStyle.dmStyleNumberType.dmStyleNumberTypePercent;
                        }
                    }
                }
            }
            return link.GetVar();

            bool endWithPercentageMark(string text) {
                return !string.IsNullOrWhiteSpace(text) && text.EndsWith("%");
            }

            // Only the first character is tested, so " $5" or "-$5" is not treated as currency.
            bool startWithValidCurrencyValue(string text) {
                var currencyChars = new HashSet<char>() { '$', '¥', '€', '£' };
                return !string.IsNullOrWhiteSpace(text) && currencyChars.Contains(text[0]);
            }
        }

        /// <summary>
        /// Applies only to a Paste transfer with the context-as-comment setting on. Any error is
        /// logged so the send goes on.
        /// </summary>
        private void ShowExportContextToExcelCommentWarning(iLinkLibPublic.dmTransferOptions transferOptions) {
            try {
                var settings = new XLinkSettings(LinkLibWrapper);
                if (transferOptions == iLinkLibPublic.dmTransferOptions.dmTransferOptionPaste && settings.ShouldExportContextLinkAsCommentAndLink) {
                    LinkedItemHelper.ShowContextToCommentWarningIfNecessary(settings);
                }
            } catch (Exception ex) {
                Logger.LogError("Failed to show export context to Excel comment warning : " + ex.Message, ex);
            }
        }

        /// <summary>
        /// When ReplaceTargetOnExport is true, the dialog is skipped and Replace is forced.
        /// Otherwise the dialog shows the occupying content and returns the operator and transfer
        /// option by ref. The method returns false only for the No option.
        /// </summary>
        private bool ContinueIfCellOccupied(string cellContent, ref iLinkLibPublic.dmTransferOptions transferOptions, bool chooseOperator, ref string newOperator) {
            if (Convert.ToBoolean(LinkLibWrapper.GetSetting("ReplaceTargetOnExport", "False"))) {
                transferOptions = iLinkLibPublic.dmTransferOptions.dmTransferOptionReplace;
                LogExportReplaceUsage(transferOptions);
                return true;
            }

            var dialog = new fDialog(cellContent, chooseOperator);
            dialog.ShowDialog();
            newOperator = dialog.gOperator;
            transferOptions = dialog.gResult;

            LogExportReplaceUsage(transferOptions);
            return transferOptions != iLinkLibPublic.dmTransferOptions.dmTransferOptionNo;
        }

        /// <summary>
        /// Only Add, Paste and Replace produce a usage event; No and any other option map to
        /// InvalidEvent and are not logged.
        /// </summary>
        private void LogExportReplaceUsage(iLinkLibPublic.dmTransferOptions transferOptions) {
            var originalSDMUsageEvent = SdmUsageEvent.InvalidEvent;
            switch (transferOptions) {
                case iLinkLibPublic.dmTransferOptions.dmTransferOptionAdd:
                    originalSDMUsageEvent = SdmUsageEvent.AddExportAttempt;
                    break;
                case iLinkLibPublic.dmTransferOptions.dmTransferOptionPaste:
                    originalSDMUsageEvent = SdmUsageEvent.PasteExportAttempt;
                    break;
                case iLinkLibPublic.dmTransferOptions.dmTransferOptionReplace:
                    originalSDMUsageEvent = SdmUsageEvent.ReplaceExportAttempt;
                    break;
            }
            if (originalSDMUsageEvent != SdmUsageEvent.InvalidEvent) {
                UsageLogger.Log(originalSDMUsageEvent);
            }
        }

        private void SendTable() {
            // Passed to UpdateAreaFromDMTable2 so the area update is asked not to overwrite.
            const bool OVERWRITE = false;

            try {
                // The selection is expected to be a JSON array of rows. An empty array makes
                // data[0] throw, and the catch below logs it.
                var data = JsonConvert.DeserializeObject<CellDef[][]>(((CefHtmlDocumentViewModel)Document).GetHtmlSelection);
                var colCount = 0;
                // The column count is the sum of the first row's colSpans, e.g. spans 2, 1, 1 give
                // a 4-column table. The row count is data.Length.
                for (var i = 0; i < data[0].Length; i++) {
                    colCount += data[0][i].colSpan;
                }

                var dmTable = new iDMTable();
                dmTable.Create(data.Length, colCount);
                var culture = Document.ResolveCulture();
                for (var rowIndex = 0; rowIndex < data.Length; rowIndex++) {
                    // Table rows and columns are 1-based, while data stays 0-based.
                    var estimatedRowIndex = rowIndex + 1;
                    for (var colIndex = 0; colIndex < data[rowIndex].Length; colIndex++) {
                        var currentCell = data[rowIndex][colIndex];
                        // Non-breaking spaces become plain spaces before the text is used for the
                        // link value and the cell text.
                        currentCell.text = currentCell.text.Replace('\u00A0', ' '); // fix for nbsp being caught by xlink table to lines
                        // A cell goes into the first blank column the table reports for its row,
                        // not at colIndex. A reported 0 is logged and replaced by column 1.
                        var estimatedColumnIndex = dmTable.ColIndexOfFirstBlankCellInRow(estimatedRowIndex);
                        if (estimatedColumnIndex == 0) {
                            Logger.LogWarning($"First empty cell reported as 0. Using first col instead. Row = {rowIndex}");
                            estimatedColumnIndex = 1;
                        }

                        var link = new iSource();
                        // A source link is loaded only when LinkTableText is on or the cell is
                        // numeric; otherwise the cell keeps an empty iSource. The link is located
                        // by the 0-based row and the definition's actualCol.
                        if (SdmWindowViewModel.Settings.LinkTableText || currentCell.isNumeric) {
                            var sourceLink = ((CefHtmlDocumentViewModel)Document).GetSourceLink("Table", rowIndex, data[rowIndex][colIndex].actualCol);
                            link.LoadFromXMLStr(sourceLink, "");
                            link.set_UpdateValue(currentCell.isNumeric, false, "", default(DateTime), culture, currentCell.text);
                        }

                        // The cell text is trimmed, but the link's update value above received the
                        // untrimmed text.
                        var cell = new iDMTableCell() { Text = currentCell.text.Trim(), Source = link };
                        cell.Init(dmTable, estimatedRowIndex, estimatedColumnIndex);
                        cell.ColSpan = currentCell.colSpan;
                        cell.RowSpan = currentCell.rowSpan;
                        currentCell.styles.SetTableCellFormats(cell);
                        dmTable.set_Cell(estimatedRowIndex, estimatedColumnIndex, cell);
                    }
                }

                // Cleanup runs only after every cell is placed: format characters are
                // consolidated, then blank columns and blank rows are removed, then context info
                // is stored.
                dmTable.ConsolidateFormatChars();
                dmTable.DeleteBlankColumns();
                dmTable.DeleteBlankRows();
                dmTable.StoreCellContextInfo();
                var errorMessage = "";
                dynamic excel = LinkLibWrapper.XLCOMObj();
                dynamic result = excel.UpdateAreaFromDMTable2(dmTable.GetVar(), OVERWRITE, ref errorMessage, false, false);
                // A warning box appears only when the update returned false and also set a
                // non-empty error message.
                if (!result && errorMessage != "") {
                    MessageBox.Show(errorMessage, "BelreVo", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                }
                ActivateExcelApp();
            } catch (Exception ex) {
                Logger.LogError("Failed to send : " + ex.Message, ex);
            }
        }

        private void SendText(string newOperator, bool isContext) {
            try {
                CultureInfo culture = Document.ResolveCulture();
                var link = new iSource();
                var sourceLink = ((CefHtmlDocumentViewModel)Document).GetSourceLink("Cell", -1, -1);
                link.LoadFromXMLStr(sourceLink, "");
                dynamic excel = LinkLibWrapper.XLCOMObj();
                var transferOptions =  iLinkLibPublic.dmTransferOptions.dmTransferOptionNo;
                // Guesses date, year, currency, percent or plain number styling from the selected
                // text for Excel to apply.
                object linkStyle = CreateLinkStyle(Document.SelectedText);
                bool result = false;
                string message = "";
                string warningMessage = "";
                bool chooseOperator = false;
                // The link value is stored as non-numeric text, whatever style was guessed above.
                link.set_UpdateValue(false, false, "", default(DateTime), culture, Document.SelectedText);
                // When the setting is absent, MoveDownXL defaults to true.
                var MoveDownXL = Convert.ToBoolean(LinkLibWrapper.GetSetting("MoveDownXL", "true"));
                if (link != null) {
                    // The COM return value is negated, so result true means this attempt did not
                    // complete. In that case message can carry the content of the occupied target.
                    result = !excel.DMXLinkUpdateFromIE5(link.EncryptedXML("", false), false, newOperator, MoveDownXL, ref warningMessage, false, ref message, isContext, ref transferOptions, ref chooseOperator, linkStyle);
                }

                // The retry runs once, after ContinueIfCellOccupied has set transferOptions and
                // possibly newOperator. A No answer skips the retry.
                if (result && message != "" && ContinueIfCellOccupied(message, ref transferOptions, chooseOperator, ref newOperator)) {
                    ShowExportContextToExcelCommentWarning(transferOptions);
                    result = !excel.DMXLinkUpdateFromIE5(link.EncryptedXML("", false), false, newOperator, MoveDownXL, ref warningMessage, false, ref message, isContext, ref transferOptions, ref chooseOperator, linkStyle);
                }

                // Logs the case where the target was occupied, no transfer option was chosen and
                // the send still did not complete.
                if ((transferOptions == iLinkLibPublic.dmTransferOptions.dmTransferOptionNo) && result && (message != "")) {
                    Logger.LogError("Failed to send: transferOptions is None");
                }

                // The warning text is shown only when result is true, i.e. the last update did not
                // complete.
                if (result && (warningMessage != "")) {
                    MessageBox.Show(warningMessage, "BelreVo", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                }
                ActivateExcelApp();
            } catch (Exception ex) {
                Logger.LogError("Failed to send : " + ex.Message, ex);
            }
        }
    }
}
