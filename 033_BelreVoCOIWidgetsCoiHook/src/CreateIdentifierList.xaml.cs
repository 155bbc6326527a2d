/*
 * Runs the Upload Portfolio window, where the user picks an identifier range and an optional
 * shares range in Excel and uploads them as a portfolio. Each picker button hides the window and
 * opens a cell picker that accepts only a single row or column. When the picker closes, the window
 * reappears and the picked address is stored in a dependency property bound through DataContext.
 * Upload hides the window, reads and validates the identifiers, pairs them by position with the
 * shares, serializes the pairs to JSON and hands them to a modal HTML save dialog. The returned
 * name becomes a file name opened through a custom URL command, and the window closes whether or
 * not any step succeeded.
 */
using BelreVo.Utilities.Office.Excel;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Reflection;
using System.Windows;
using System.Windows.Interop;
using System.Windows.Controls;
using System.Runtime.InteropServices;
using System.Reflection.Emit;
using BelreVo.Utilities.Office;
using BelreVo.Platform.Dialogs;
using System.Windows.Forms;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.CellRefPicker;
using Newtonsoft.Json;

namespace BelreVo.COIWidgets.CoiHook
{
    /// <summary>
    /// Handles Upload Portfolio by taking in a list of tickers (and optional shares) in Excel,
    /// saving them as a portfolio and opening it on the desktop app.
    /// </summary>
    public partial class CreateIdentifierList : Window
    {
        private static readonly Object Optional = Missing.Value;
        private readonly ExcelApplication _excel;
        /// <summary>
        /// Holds the address string returned by the identifier picker. It stays null until a pick
        /// completes, and UploadPortfolio treats null or empty as nothing to upload.
        /// </summary>
        private static readonly DependencyProperty IdentifierRangeSelectionProperty = DependencyProperty.Register("IdentifierRangeSelection",
            typeof(string), typeof(CreateIdentifierList), new PropertyMetadata(null));
        /// <summary>
        /// Holds the shares picker result. Null or empty means the portfolio is built from
        /// identifiers alone, with no shares.
        /// </summary>
        private static readonly DependencyProperty SharesRangeSelectionProperty =
            DependencyProperty.Register("SharesRangeSelection", typeof(string), typeof(CreateIdentifierList),
                new PropertyMetadata(null));

        public string SharesRangeSelection
        {
            get => (string)GetValue(SharesRangeSelectionProperty);
            set => SetValue(SharesRangeSelectionProperty, value);
        }

        public string IdentifierRangeSelection
        {
            get => (string)GetValue(IdentifierRangeSelectionProperty);
            set => SetValue(IdentifierRangeSelectionProperty, value);
        }

        /// <summary>
        /// DataContext is set to the window itself so the XAML bindings resolve against the two
        /// selection properties. The Excel wrapper is kept for three uses: the pickers, reading the
        /// ranges, and owning the save dialog.
        /// </summary>
        public CreateIdentifierList(ExcelApplication excel)
        {
            DataContext = this;
            InitializeComponent();
            _excel = excel;
        }

        /// <summary>
        /// Accepts a range that is at most one column wide or at most one row tall: A1:A10 and
        /// A1:D1 pass, A1:B2 fails, and null fails.
        /// </summary>
        private static bool CheckValidSelection(Microsoft.Office.Interop.Excel.Range selectedRange)
        {
            if (selectedRange is null)
            {
                return false;
            }

            return selectedRange.Columns.Count <= 1 || !(selectedRange.Rows.Count > 1);
        }

        /// <summary>
        /// Reshows the window after a picker closes or after a failure. InvalidOperationException
        /// is logged and swallowed; this covers calling Show on a window that has already been
        /// closed. Any other exception is logged and rethrown to the caller.
        /// </summary>
        private void TryUnhide()
        {
            try
            {
                Show();
            }
            catch (InvalidOperationException e)
            {
                Log.Error($"Error unhiding the Upload Portfolio window", e);
            }
            catch (Exception e)
            {
                Log.Error($"Error unhiding the Upload Portfolio window", e);
                throw;
            }
        }

        /// <summary>
        /// Closes the window. Any exception is logged and rethrown, so the failure still reaches
        /// the button handler that called this method.
        /// </summary>
        private void LoggedClose()
        {
            try
            {
                Close();
            }
            catch (Exception e)
            {
                Log.Error($"Error closing Upload Portfolio dialog", e);
                throw;
            }
        }

        /// <summary>
        /// Hides this window while the picker is open so the user can select cells in Excel. The
        /// picker's Closed handler reshows the window. If the picker cannot be created or shown,
        /// the catch block reshows it directly, so the window is not left hidden.
        /// </summary>
        private void BtnIdentifiersRangePickerClick(object sender, RoutedEventArgs e)
        {
            try
            {
                var cellPicker = new DefaultCellRefPickerForm(_excel, true,
                    new DefaultCellRefPickerForm.CheckValidSelection(CheckValidSelection), Constants.InvalidSelectionMsg);
                Hide();
                // Bring the owner window to the foreground in case nothing becomes foreground after the hide
                WinApi.SetForegroundWindow(new WindowInteropHelper(this).Owner);
                cellPicker.Closed += OnRefIdentifierPickerClosed;
                cellPicker.Show();
            }
            catch (Exception ex)
            {
                Log.Error($"Error selecting identifiers range", ex);
                TryUnhide();
            }
        }

        /// <summary>
        /// Copies the picker's result into IdentifierRangeSelection, replacing any earlier pick
        /// with whatever the picker returns. The finally block reshows the window even if the cast
        /// or the read fails.
        /// </summary>
        private void OnRefIdentifierPickerClosed(object obj, EventArgs args)
        {
            try
            {
                IdentifierRangeSelection = ((DefaultCellRefPickerForm)obj).SelectionResult;
            }
            catch (Exception ex)
            {
                Log.Error($"Error closing identifier picker", ex);
            }
            finally
            {
                TryUnhide();
            }
        }

        /// <summary>
        /// Follows the same hide, pick and reshow sequence and the same single row or column rule
        /// as the identifier picker, but stores the result in SharesRangeSelection.
        /// </summary>
        private void BtnSharesRangePickerClick(object sender, RoutedEventArgs e)
        {
            try
            {
                var cellPicker = new DefaultCellRefPickerForm(_excel, true,
                    new DefaultCellRefPickerForm.CheckValidSelection(CheckValidSelection), Constants.InvalidSelectionMsg);
                Hide();
                WinApi.SetForegroundWindow(new WindowInteropHelper(this).Owner);
                cellPicker.Closed += OnRefSharedPickerClosed;
                cellPicker.Show();
            }
            catch (Exception ex)
            {
                Log.Error($"Error selecting shares range", ex);
                TryUnhide();
            }
        }

        private void OnRefSharedPickerClosed(object obj, EventArgs args)
        {
            try
            {
                SharesRangeSelection = ((DefaultCellRefPickerForm)obj).SelectionResult;
            }
            catch (Exception ex)
            {
                Log.Error($"Error closing shares picker", ex);
            }
            finally
            {
                TryUnhide();
            }
        }

        /// <summary>
        /// Hides the window before the upload so it is not shown behind the save dialog. The
        /// finally block closes the window after success, failure or an exception, so every Upload
        /// click ends this dialog.
        /// </summary>
        private void BtnUploadClick(object sender, RoutedEventArgs e)
        {
            try
            {
                Hide();
                if (!UploadPortfolio())
                {
                    Log.Debug($@"Upload portfolio failed for identifier list: {IdentifierRangeSelection} and shares: {SharesRangeSelection}");
                }
            }
            catch (Exception ex)
            {
                Log.Error($@"Clicking upload button in Upload Portfolio failed.", ex);
            }
            finally
            {
                LoggedClose();
            }
        }

        private void BtnCancelClick(object sender, RoutedEventArgs e)
        {
            LoggedClose();
        }

        private void HelpClick(object sender, RoutedEventArgs e)
        {
            try
            {
                OnlineAssistantHelper.LaunchOnlineAssistant("EXCEL", "EXCEL_CREATE_LIST");
            }
            catch (Exception ex)
            {
                Log.Error($@"Clicking help button in Upload Portfolio failed.", ex);
            }
        }

        // PAC Object that bundles equity symbols and shares information to be serialized
        private class PortfolioInfo
        {
            /// <summary>
            /// Field names are serialized as written, so the JSON uses lowercase "symbol" and
            /// "shares". Because shares is nullable, an identifier-only upload produces entries
            /// such as [{"symbol":"ABC","shares":null}].
            /// </summary>
            public string symbol;
            public double? shares;
        }

        /// <summary>
        /// Uploads portfolio by saving it and launching an syvarel command that opens the saved portfolio file
        /// </summary>
        private bool UploadPortfolio()
        {
            try
            {
                // A missing identifier range stops the upload before any dialog opens.
                if (string.IsNullOrEmpty(IdentifierRangeSelection))
                {
                    return false;
                }
                // An empty name covers every earlier stop: an empty or invalid identifier list, a
                // shares count mismatch, a JSON failure, or a save dialog closed without a result.
                string portFileName = LaunchSavePortfolioDialog();
                if (string.IsNullOrEmpty(portFileName))
                {
                    return false;
                }

                // Lets any process take the foreground, so the application handling the launched
                // command can bring its window in front of Excel.
                WinApi.AllowSetForegroundWindow(WinApi.ASFW_ANY);
                // The file name is appended to the command as returned by the dialog; for example,
                // a dialog result of "index:myport" ends the command with &_FILE=MYPORT.OFDB.
                Process.Start("syvarel://BELREVO/Data Central 2?_COMMAND=OPEN_FILE&_FILE=" + portFileName);

                return true;
            }
            catch (Exception ex)
            {
                Log.Error($@"Failed to upload portfolio: ", ex);
                return false;
            }
        }

        private string CreatePortfolioJson()
        {
            try
            {
                // Passing false keeps identifiers as typed, with no leading apostrophe. An empty
                // result means GetIdentifierList has already shown its own error, so this method
                // returns without showing another dialog.
                List<string> identifierCol = GetIdentifierList(false).ToList();
                if (identifierCol.Count() == 0)
                {
                    return string.Empty;
                }
                List<PortfolioInfo> pJson;
                if (!string.IsNullOrEmpty(SharesRangeSelection))
                {
                    // Shares are read as doubles and paired with identifiers by position. The
                    // first share goes with the first identifier, wherever each range sits on the
                    // sheet.
                    List<double> sharesCol = _excel.GetRange(SharesRangeSelection).GetContents<double>()
                        .ToList();

                    // A count mismatch shows an error and stops the upload, so no identifier is
                    // silently dropped.
                    if (sharesCol.Count() != identifierCol.Count())
                    {
                        CustomDialog.ShowError(Properties.Resources.SharesListNotMatchIdentifierListErrorMsg);
                        Log.Warn($"Shares list count: {sharesCol.Count()} doesn't match with Identifier list count: {identifierCol.Count()}. {Properties.Resources.SharesListNotMatchIdentifierListErrorMsg}");
                        return string.Empty;
                    }

                    pJson = identifierCol.Zip(sharesCol, (first, second) => new PortfolioInfo { symbol = first, shares = second})
                        .ToList();
                }
                else
                {
                    // Without a shares range, each entry gets only a symbol and shares stays null.
                    pJson = new List<PortfolioInfo>();

                    foreach (var item in identifierCol)
                    {
                        pJson.Add(new PortfolioInfo {symbol = item});
                    }
                }
                return JsonConvert.SerializeObject(pJson);
            }
            catch (Exception ex)
            {
                // Any exception ends in an empty string, which LaunchSavePortfolioDialog treats
                // the same as a stopped upload.
                Log.Error($"Failed to create portfolio Json: {ex}");
                return string.Empty;
            }
        }

        private string LaunchSavePortfolioDialog()
        {
            try
            {
                string portfolioJson = CreatePortfolioJson();
                if (string.IsNullOrEmpty(portfolioJson))
                {
                    Log.Error($@"Error creating portfolio Json. Save portfolio dialog will not launch.");
                    return string.Empty;
                }

                // The using block disposes the dialog once its result has been read.
                using (var savePortDialog = new HtmlDialog())
                {
                    savePortDialog.Service = "Sidebar";
                    savePortDialog.Url = "#/savePortfolioDialog/";
                    // The whole portfolio is passed as one JSON string in the dialog's argument
                    // array. Setting the Excel window handle as owner ties the modal dialog to
                    // Excel.
                    savePortDialog.Arguments = new[] { portfolioJson };
                    savePortDialog.Owner = _excel.Hwnd;
                    savePortDialog.ShowModal();
                    // No results means the dialog was closed without saving, so an empty name is
                    // returned and the upload ends.
                    if (savePortDialog.DialogResults.Length == 0)
                    {
                        return string.Empty;
                    }
                    // Uppercasing runs before the prefix is removed, so the prefix is stripped
                    // whatever its case: "index:MyPort" becomes "INDEX:MYPORT", then "MYPORT",
                    // then "MYPORT.OFDB". Only the first result is used.
                    return savePortDialog.DialogResults[0].ToUpper().Replace("INDEX:", "") + ".OFDB";
                }

            }
            catch (Exception ex)
            {
                Log.Error($@"Error occurred when launching the save portfolio dialog: {ex}");
                return string.Empty;
            }
        }

        /// <summary>
        /// Reads the identifier range as strings and validates each one in order. It stops at the
        /// first bad identifier, after IsValidIdentifier has shown its error, and returns the
        /// shared empty list, so one upload shows at most one validation error. When shouldFormat
        /// is set, each identifier gets a leading apostrophe, so "ABC" becomes "'ABC".
        /// </summary>
        private IEnumerable<string> GetIdentifierList(bool shouldFormat = false)
        {
            List<string> identifierCol =
                _excel.GetRange(IdentifierRangeSelection).GetContents<string>().ToList();
            if (identifierCol.Count() == 0)
            {
                CustomDialog.ShowError(Properties.Resources.EmptyIdentifierListErrorMsg);
                Log.Warn($@"Selected Identifier list is empty. {Properties.Resources.EmptyIdentifierListErrorMsg}");
                return Constants.EmptyList;
            }

            var updatedIdentifierCol = new List<string>();
            foreach (string identifier in identifierCol)
            {
                if (!IsValidIdentifier(identifier))
                {
                    return Constants.EmptyList;
                }
                updatedIdentifierCol.Add(shouldFormat ? "'" + identifier : identifier);
            }
            
            return updatedIdentifierCol;
        }

        /// <summary>
        /// Validation method to check if an identifier contains any illegal characters or exceeds max characters limit.
        /// </summary>
        /// <param name="identifier">Identifiers to validate.</param>
        /// <returns>true if valid identifiers</returns>
        private static bool IsValidIdentifier(string identifier)
        {
            // Illegal entries are matched as substrings through string.Contains. A failing
            // identifier gets a dialog naming it, plus a log line listing every illegal entry.
            if (Constants.IdentifierIllegalChars.Any(identifier.Contains))
            {
                CustomDialog.ShowError(string.Format(Properties.Resources.InvalidIdentifier, identifier));
                Log.Warn($@"Identifier: {identifier} " +
                         $@"cannot contain any of the following characters:" +
                         $@"{string.Join(",", Constants.IdentifierIllegalChars)}");
                return false;
            }

            // Count() here is the LINQ count of the string's characters, which equals its Length.
            // The check runs only after the illegal-character check has passed.
            if (identifier.Count() > Constants.IdentifierMaxLength)
            {
                CustomDialog.ShowError(string.Format(Properties.Resources.IdentifierCharLimitExceeded,
                    identifier, Constants.IdentifierMaxLength));
                Log.Warn($@"Identifier: {identifier} exceeds max character limit of {Constants.IdentifierMaxLength}");
                return false;
            }

            return true;
        }
    }
}
