/*
 * Provides a COM-visible Windows Forms dialog that lists linked items in a sortable, multi-column
 * list and passes most button actions to a handler object supplied by the caller. The caller
 * constructs the form and then calls InitLinkedItemsForm, which stores the handler, clears the
 * selection, sorts the rows, sets the button states and may show the form modally over a native
 * window. The caller fills both dropdowns and the rows through the public methods. A change in
 * either dropdown empties the rows and asks the handler to UpdateList. Button states are
 * recomputed from the selection and from handler queries. Column widths and the highlighted sort
 * column are loaded from SettingsStore at construction and saved on closing.
 */
namespace BelreVo.BelroRen.LinkedItemWizardForm
{
    using BelreVo.Utilities.Atlas;
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Drawing;
    using System.Globalization;
    using System.Runtime.InteropServices;
    using System.Windows.Forms;

    [Guid("A2ADAC96-C05D-4b7a-B4E3-3D8390918CAA"), ClassInterface(ClassInterfaceType.None), ProgId("BelreVo.XLink.LinkedItemWizard.XLinkedItemWizardClass"), ComVisible(true)]
    public class XLinkedItems : Form, IXLinkedItemsForm
    {
        /// <summary>
        /// Index 4 is the colHeaderFullAdress column under the column order that
        /// InitializeComponent adds (Number, LinkClass, PieceValue, FullItemText, FullAdress, ...).
        /// </summary>
        private const int DefaultSortedColumnIndex = 4;
        /// <summary>
        /// Used as the settings key for the sort column and also as an extra key in
        /// _defaultSettings, next to the column header texts.
        /// </summary>
        private const string SortedColumnKey = "SortedColumn";

        //saved listview columns width
        private Dictionary<string, int> _listViewWidths;
        /// <summary>
        /// One sorter instance is kept for the life of the form, so SortListItems and column clicks
        /// only change its conditions and re-sort.
        /// </summary>
        private readonly ListViewColumnSorter _lvwColumnSorter;
        /// <summary>
        /// Maps each column header text to its designer width, plus SortedColumnKey to the default
        /// sort index. It is the fallback passed to SettingsStore when widths are loaded.
        /// </summary>
        private readonly Dictionary<string, int> _defaultSettings = new Dictionary<string, int>();
        /// <summary>
        /// Holds the column whose header OnDrawColumnHeader paints blue. It is loaded in
        /// LoadSettings, changed by column clicks and saved on closing.
        /// </summary>
        private int _sortedColumnIndex = DefaultSortedColumnIndex;
        /// <summary>
        /// True from construction until the first SelectAllItems call, and again while
        /// SelectAllItems changes each row. While it is set, the list's click, key and selection
        /// handlers return at once, so per-row selection events don't each recompute buttons or
        /// call the handler.
        /// </summary>
        private bool _ignoreEvent;
        /// <summary>
        /// Set by InitLinkedItemsForm and cleared by CloseForm. Every forwarding handler checks it
        /// for null first, except SetButtonState and the export handlers.
        /// </summary>
        private IXLinkItemsEventHandlers _vbLinkedItemsHandler;
        /// <summary>
        /// Null when the handler does not also implement the enhanced interface. In that case
        /// SetButtonState allows source and unlink operations and hides the export buttons.
        /// </summary>
        private IXLinkItemsEventHandlersEnhanced EnhancedHandler => _vbLinkedItemsHandler as IXLinkItemsEventHandlersEnhanced;
        private bool AnyCommentsAvailable => EnhancedHandler != null && EnhancedHandler.AnyCommentsOrContextLinksAvailable;
        private bool AnyCommentsSelected => EnhancedHandler != null && EnhancedHandler.AnyCommentsOrContextLinksSelected;

        /// <summary>
        /// The size from InitializeComponent becomes MinimumSize, so the form can't shrink below
        /// its designed size. This is why QAbtnMaxMinWidthClick can set Width to 0.
        /// </summary>
        public XLinkedItems()
        {
            InitializeComponent();
            AutoSize = false;
            MinimumSize = new Size(Width, Height);

            // create an instance of a ListView column sorter and assign it to the ListView control.
            _lvwColumnSorter = new ListViewColumnSorter();
            // Sorting goes through this comparer, so Sort calls use whatever column was last set
            // with SetSortingConditions.
            QAlistViewLinkedItems.ListViewItemSorter = _lvwColumnSorter;
            QAlistViewLinkedItems.FullRowSelect = true;
            // Owner drawing is turned on only to restyle the headers; OnDrawItem and OnDrawSubItem
            // hand rows back to default drawing.
            QAlistViewLinkedItems.OwnerDraw = true;
            QAlistViewLinkedItems.View = View.Details;
            QAlistViewLinkedItems.DrawItem += OnDrawItem;
            QAlistViewLinkedItems.DrawSubItem += OnDrawSubItem;
            QAlistViewLinkedItems.DrawColumnHeader += OnDrawColumnHeader;

            MenuItemExportAll.Click += MenuItemExportAllOnClick;
            MenuItemExportSelection.Click += MenuItemExportSelectionOnClick;

            // List events stay ignored until InitLinkedItemsForm runs SelectAllItems(false), which
            // clears this flag.
            _ignoreEvent = true;
            // Must run before LoadSettings, because LoadListViewWidth passes _defaultSettings to
            // the store as fallbacks.
            InitDefaultSettings();
            LoadSettings();
        }

        //called from caller class (DMBTASK) to init form's handlers
        public void InitLinkedItemsForm(IXLinkItemsEventHandlers vbHandlers, IntPtr excelHandle)
        {
            _vbLinkedItemsHandler = vbHandlers;
            // Besides deselecting every row, this is the first call that sets _ignoreEvent to
            // false, so list events only start being handled from here on.
            SelectAllItems(false);
            SortListItems();
            SetEditDocDefnState();
            // SetButtonState queries the handler only when rows are selected, and the previous
            // line has just cleared the selection.
            SetButtonState();

            QAlistViewLinkedItems.Focus();

            // A dialog is shown only if the form is not yet visible and the handle is non-zero.
            // ShowDialog blocks until the form closes, with the wrapped native window as owner.
            // With a zero handle the method returns, and showing the form is left to the caller.
            if (!Visible && !excelHandle.Equals(IntPtr.Zero))
            {
                ShowDialog(new UIExtensions.WindowWrapper(excelHandle));
            }
        }
        /// <summary>
        /// Overload for callers that pass the window handle as a 32-bit integer; it wraps the value
        /// in an IntPtr and forwards it.
        /// </summary>
        public void InitLinkedItemsForm(IXLinkItemsEventHandlers vbHandlers, int excelHandle)
        {
            InitLinkedItemsForm(vbHandlers, new IntPtr(excelHandle));
        }

        /// <summary>
        /// Records each column's designer width once per header text; a repeated text keeps the
        /// first width. Because the method ends with a plain Add of SortedColumnKey, a second call
        /// would throw on the duplicate key.
        /// </summary>
        private void InitDefaultSettings()
        {
            foreach (ColumnHeader columnHeader in QAlistViewLinkedItems.Columns)
            {
                if (!_defaultSettings.ContainsKey(columnHeader.Text))
                {
                    _defaultSettings.Add(columnHeader.Text, columnHeader.Width);
                }
            }

            _defaultSettings.Add(SortedColumnKey, DefaultSortedColumnIndex);
        }

        /// <summary>
        /// Returns the current display text of the Show Links In dropdown, not its index.
        /// </summary>
        public string GetSourceType()
        {
            return QAcmbShowLinksIn.Text;
        }

        /// <summary>
        /// Remove all items from the linked items list.
        /// </summary>
        public void ClearLinkedItemList()
        {
            QAlistViewLinkedItems.Items.Clear();
        }

        /// <summary>
        /// Sorts the linked items by the default sort column.
        /// </summary>
        public void SortListItems()
        {
            // Always sorts by column 4 (full address) and leaves _sortedColumnIndex unchanged.
            _lvwColumnSorter.SetSortingConditions(DefaultSortedColumnIndex);
            QAlistViewLinkedItems.Sort();
        }

        /// <summary>
        /// Finds the piece value column by comparing header texts, not by reference. That column is
        /// fitted to its content only when the longest value is longer than its header text; every
        /// other column is fitted to its header. For example, with a 10-character header, a longest
        /// value of 12 characters picks ColumnContent, while one of 8 picks HeaderSize.
        /// </summary>
        public void AutosizeColumns()
        {
            foreach (ColumnHeader _item in QAlistViewLinkedItems.Columns)
            {
                if (_item.Text.Equals(colHeaderPieceValue.Text))
                {
                    int length = MaxLinkedValueLength();

                    colHeaderPieceValue.AutoResize((length > colHeaderPieceValue.Text.Length
                        ? ColumnHeaderAutoResizeStyle.ColumnContent
                        : ColumnHeaderAutoResizeStyle.HeaderSize));
                }
                else
                {
                    _item.AutoResize(ColumnHeaderAutoResizeStyle.HeaderSize);
                }
            }
        }
        /// <summary>
        /// Returns an empty string when the dropdown is disabled or its first entry (index 0) or
        /// nothing (-1) is selected. Otherwise it returns the selected text.
        /// </summary>
        public string GetSourceName()
        {
            string strDocName = string.Empty;

            if ((QAcmbSourceFile.Enabled) && (QAcmbSourceFile.SelectedIndex > 0))
            {
                strDocName = QAcmbSourceFile.Text;
            }

            return strDocName;
        }
        public void RestoreFormState(int top, int left, int height, int width)
        {
        }
        /// <summary>
        /// Close raises FormClosing, which saves the settings, before the handler reference is
        /// dropped.
        /// </summary>
        public void CloseForm()
        {
            Close();

            //clear the hold of the handler in LiW object so COM can unload
            _vbLinkedItemsHandler = null;
        }
        /// <summary>
        /// Return the XLItem IDs of all currently selected items.
        /// </summary>
        public string[] GetSelectedItemKeys()
        {
            // Each key is SubItems[0], the item number that AddListItem formatted with the
            // invariant culture. Keys come in the list's current display order.
            List<string> selectedItemKeys = new List<string>();
            foreach (ListViewItem listItem in QAlistViewLinkedItems.Items)
            {
                if (listItem.Selected)
                {
                    selectedItemKeys.Add(listItem.SubItems[0].Text);
                }
            }
            return selectedItemKeys.ToArray();
        }

        /// <summary>
        /// Populates the dropdown containing the list of documents to filter by.
        /// </summary>
        public void SetUpSourceFilesDropdown(string prevSource, ref string[] docDefns, bool rememberSourceFiles)
        {
            // The old entries are removed first. With a null array the dropdown stays empty and
            // its Enabled state is left as it was.
            QAcmbSourceFile.Items.Clear();
            if (docDefns == null)
            {
                return;
            }
            QAcmbSourceFile.Items.AddRange(docDefns);
            // The dropdown is enabled only when there is more than one entry, so a single entry
            // cannot be changed and GetSourceName returns empty.
            QAcmbSourceFile.Enabled = QAcmbSourceFile.Items.Count > 1;
            // The earlier source is restored only when remembering is requested, a name was given
            // and the dropdown is enabled. Setting Text selects the entry with that text if one
            // exists; otherwise SelectedIndex stays -1.
            if ((rememberSourceFiles) && (!String.IsNullOrEmpty(prevSource)) && (QAcmbSourceFile.Enabled))
            {
                QAcmbSourceFile.Text = prevSource;
            }

            // No selection or the first entry falls back to index 0 in black. Any later entry is
            // shown in red, the same colouring SourceFileIndex applies. Changing SelectedIndex
            // raises CboSourceFileSelectedIndexChanged, which empties the rows and asks the
            // handler to UpdateList.
            if ((QAcmbSourceFile.SelectedIndex == -1) || (QAcmbSourceFile.SelectedIndex == 0))
            {
                QAcmbSourceFile.ForeColor = Color.Black;
                QAcmbSourceFile.SelectedIndex = 0;
            }
            else
            {
                QAcmbSourceFile.ForeColor = Color.Red;
            }
        }

        /// <summary>
        /// Populates the "Show Links In" dropdown and selects the item that starts with the test string.
        /// </summary>
        public void SetUpShowLinksFromDropdown(string testString, int testStringLen, ref string[] showLinksInItems)
        {
            // Stays 0 when no entry matches, so the first entry is selected by default.
            int selectedIndex = 0;
            QAcmbShowLinksIn.Items.Clear();
            QAcmbShowLinksIn.Items.AddRange(showLinksInItems);

            for (int i = 0; i < QAcmbShowLinksIn.Items.Count; i++)
            {
                // Compares only the first testStringLen characters, ignoring case, and the first
                // match wins. Every entry examined must be at least testStringLen characters long,
                // or Substring throws. For example, with "Sh" and length 2, an entry "SHEET"
                // matches.
                if (QAcmbShowLinksIn.Items[i].ToString().Substring(0, testStringLen).Equals(testString,
                                                                                      StringComparison.OrdinalIgnoreCase))
                {
                    selectedIndex = i;
                    break;
                }
            }

            // If the index actually changes, CboShowLinksInSelectedIndexChanged runs, which
            // empties the rows and asks the handler to refresh them.
            QAcmbShowLinksIn.SelectedIndex = selectedIndex;
        }

        public void InitStartTimeCaption(string timeStr)
        {
            lblStartTime.Text = "Session start time: " + timeStr;
        }

        /// <summary>
        /// Returns 0 when the dropdown is disabled or when nothing or the first entry is selected;
        /// otherwise it returns the selected index. It also recolours the dropdown text, black for
        /// 0 and red otherwise, as a side effect.
        /// </summary>
        public int SourceFileIndex()
        {
            int idx = 0;
            if (QAcmbSourceFile.Enabled)
            {
                idx = QAcmbSourceFile.SelectedIndex;

            }
            if ((idx == -1) || (idx == 0))
            {
                idx = 0;
                QAcmbSourceFile.ForeColor = Color.Black;
            }
            else
            {
                QAcmbSourceFile.ForeColor = Color.Red;
            }
            return idx;
        }

        //called by VB when populating the Linked Items window
        public void AddListItem(int itemNumber, ref string[] subItems)
        {
            // The item number becomes the row text (SubItems[0]) and later the key returned by
            // GetSelectedItemKeys. subItems fills columns 1 onward, so subItems[1] lands in
            // SubItems[2], the piece value column read by MaxLinkedValueLength.
            ListViewItem item = new ListViewItem(itemNumber.ToString(CultureInfo.InvariantCulture));
            item.SubItems.AddRange(subItems);
            QAlistViewLinkedItems.Items.Add(item);
        }

        /// <summary>
        /// Enable the "Edit Source Definitions" button if a specific source file is selected.
        /// </summary>
        public void SetEditDocDefnState()
        {
            // Same condition as GetSourceName returning a non-empty name: the dropdown is enabled
            // and its selected index is above 0.
            QAbtnEditDocDefn.Enabled = (QAcmbSourceFile.Enabled && QAcmbSourceFile.SelectedIndex > 0);
        }
        /// <summary>
        /// The flag is raised while each row's Selected changes, because every change raises
        /// ItemSelectionChanged. Callers refresh buttons and the status bar once afterwards when
        /// needed.
        /// </summary>
        public void SelectAllItems(bool selectItem)
        {
            _ignoreEvent = true;

            foreach (ListViewItem item in QAlistViewLinkedItems.Items)
            {
                item.Selected = selectItem;
            }

            _ignoreEvent = false;
        }
        private void QAbtnSelectAllClick(object sender, EventArgs e)
        {
            // Selects every row with events suppressed, then updates buttons and the status bar
            // once. Only after that is the handler told.
            SelectAllItems(true);
            SetButtonState();
            UpdateStatusBar();

            QAlistViewLinkedItems.Focus();

            if (_vbLinkedItemsHandler != null)
            {
                _vbLinkedItemsHandler.SelectAll();
            }
        }

        /// <summary>
        /// Returns 0 for an empty list. Each row must have at least three subitems, or the
        /// SubItems[2] index throws.
        /// </summary>
        private int MaxLinkedValueLength()
        {
            // ReSharper disable once JoinDeclarationAndInitializer
            int maxLength;
            maxLength = 0;

            foreach (ListViewItem item in QAlistViewLinkedItems.Items)
            {
                ListViewItem.ListViewSubItem subItem = item.SubItems[2];
                if (subItem.Text.Length > maxLength)
                {
                    maxLength = subItem.Text.Length;
                }
            }

            return maxLength;
        }

        /// <summary>
        /// Enables or disables buttons depending on how many items are selected.
        /// </summary>
        private void SetButtonState()
        {
            // ReSharper disable once JoinDeclarationAndInitializer
            bool limboOnly;
            // ReSharper disable once JoinDeclarationAndInitializer
            bool single;
            // ReSharper disable once JoinDeclarationAndInitializer
            bool none;
            // ReSharper disable once JoinDeclarationAndInitializer
            bool selected;
            // ReSharper disable once JoinDeclarationAndInitializer
            int nSelCount;
            // The logic below works from three facts: whether the list has rows, how many rows are
            // selected, and what the handler reports about that selection.
            limboOnly = false;
            none = false;
            nSelCount = 0;

            //First verify that there is something to unlink
            if (QAlistViewLinkedItems.Items.Count == 0)
            {
                none = true;
            }

            //First verify that we have something selected
            if (!none)
            {
                nSelCount = QAlistViewLinkedItems.SelectedItems.Count;
            }

            //Now check to determine what should be enabled
            if (nSelCount == 1)
            {
                single = true;
            }
            else
            {
                single = false;
            }

            // For example, one selected row that the handler reports as limbo, with no enhanced
            // handler, gives Approve on, Edit off, View on and Unlink on.
            if (nSelCount > 0)
            {
                selected = true;
                // The handler is queried only when rows are selected, so it must be set by then.
                limboOnly = _vbLinkedItemsHandler.OnlyLimboSelected();
            }
            else
            {
                selected = false;
            }

            // Without the enhanced handler both operations count as supported, so only the
            // selection count decides Edit, View and Unlink.
            var supportsSourceOperation = EnhancedHandler == null || EnhancedHandler.SelectionSupportsSourceOperation;
            var supportsUnlinkOperation = EnhancedHandler == null || EnhancedHandler.SelectionSupportsUnlinkOperation;

            //Now deal with the buttons
            QAbtnApprove.Enabled = limboOnly && !none;

            // Edit needs exactly one selected row that is not limbo-only. View needs exactly one
            // selected row of any kind.
            QAbtnEdit.Enabled = (single && !limboOnly) && supportsSourceOperation;
            QAbtnView.Enabled = (single && supportsSourceOperation);
            QAbtnUnlink.Enabled = (selected && supportsUnlinkOperation);

            QAbtnAutoFit.Enabled = !none;
            QAbtnSelectAll.Enabled = !none;

            // Without the enhanced handler the export buttons are hidden, not just disabled. The
            // menu items are then left in whatever state they had.
            if (EnhancedHandler == null)
            {
                QAbtnExportCommentOptions.Visible = false;
                QAbtnExportComments.Visible = false;
            }
            else
            {
                QAbtnExportComments.Enabled = AnyCommentsSelected;
                MenuItemExportSelection.Enabled = AnyCommentsSelected;
                MenuItemExportAll.Enabled = AnyCommentsAvailable;
                QAbtnExportCommentOptions.Enabled = AnyCommentsAvailable;
            }
        }

        /// <summary>
        /// Shows the handler's full file name. With no handler the label keeps its previous text.
        /// </summary>
        private void UpdateStatusBar()
        {
            if (_vbLinkedItemsHandler != null)
            {
                lblFileFullName.Text = _vbLinkedItemsHandler.FileFullName();
            }
        }

        #region "Button Handlers"

        private void QAbtnViewClick(object sender, EventArgs e)
        {
            //Process if a single item is selected
            if (_vbLinkedItemsHandler != null)
            {
                _vbLinkedItemsHandler.ViewSource(true);
            }
        }

        private void QAbtnEditClick(object sender, EventArgs e)
        {
            //Process if a single item is selected
            if (_vbLinkedItemsHandler != null)
            {
                // The form closes right after the edit request, so nothing else on it runs after
                // EditSource.
                _vbLinkedItemsHandler.EditSource();

                //Shut down the Linked Documents; we're finished
                Close();
            }
        }

        /// <summary>
        /// Approve the selected limbo records.
        /// </summary>
        private void QAbtnApproveClick(object sender, EventArgs e)
        {
            if (_vbLinkedItemsHandler != null)
            {
                _vbLinkedItemsHandler.Approve();
            }

            // The handler may change which rows are limbo, so the buttons are recomputed after
            // approval.
            SetButtonState();

            QAlistViewLinkedItems.Focus();
        }

        private void QAbtnUnlinkClick(object sender, EventArgs e)
        {
            if (_vbLinkedItemsHandler != null)
            {
                _vbLinkedItemsHandler.UnLink();
            }
        }

        /// <summary>
        /// Autofit the column widths.
        /// </summary>
        private void QAbtnAutoFitClick(object sender, EventArgs e)
        {
            // The columns are resized locally first, and then the handler is notified.
            AutosizeColumns();

            if (_vbLinkedItemsHandler != null)
            {
                _vbLinkedItemsHandler.AutoFit();
            }
        }

        private void QAbtnMaxMinWidthClick(object sender, EventArgs e)
        {
            // The button caption acts as the toggle state, so the comparison must match the exact
            // caption text, including the mnemonic ampersand.
            if (QAbtnMaxMinWidth.Text.Equals("&>>"))
            {
                // Widening moves the form to the left edge and sets it to the primary monitor's
                // maximized width.
                Left = 0;
                Width = SystemInformation.PrimaryMonitorMaximizedWindowSize.Width;
                QAbtnMaxMinWidth.Text = "&<<";
            }
            else
            {
                // Width 0 is raised to MinimumSize, so narrowing returns the form to its designed
                // width.
                Width = 0;
                QAbtnMaxMinWidth.Text = "&>>";
            }

            if (_vbLinkedItemsHandler != null)
            {
                _vbLinkedItemsHandler.MaxMinWidth();
            }
        }

        private void QAbtnHelpClick(object sender, EventArgs e)
        {
            if (_vbLinkedItemsHandler != null)
            {
                // Passes this form's native window handle to the handler as a 32-bit integer.
                _vbLinkedItemsHandler.HelpClick(Handle.ToInt32());
            }
        }

        private void QAbtnCloseClick(object sender, EventArgs e)
        {
            if (_vbLinkedItemsHandler != null)
            {
                _vbLinkedItemsHandler.CloseLiw(); //tells DMBTASK that the LiW closed
            }

            // When the close button itself is the sender, Close is skipped, because its
            // DialogResult.Cancel already ends the modal dialog.
            if (sender != CancelButton) // This check prevents recursively calling Close() twice
            {
                Close();
            }
        }
        private void QAbtnEditDocDefnClick(object sender, EventArgs e)
        {
            if (_vbLinkedItemsHandler != null)
            {
                // The handler receives the dropdown's raw selected index, which is above 0
                // whenever this button is enabled.
                _vbLinkedItemsHandler.EditDocDefn(QAcmbSourceFile.SelectedIndex);
            }
        }

        private void CboSourceFileSelectedIndexChanged(object sender, EventArgs e)
        {
            // The rows are emptied before the handler is asked to update, so rows from the
            // previous source never remain. This also runs when SetUpSourceFilesDropdown sets the
            // index.
            QAlistViewLinkedItems.Items.Clear();
            SetEditDocDefnState();
            if (_vbLinkedItemsHandler != null)
            {
                _vbLinkedItemsHandler.UpdateList();
            }

            UpdateStatusBar();
        }

        /// <summary>
        /// Refresh the list when a new "Linked Items View" is selected.
        /// </summary>
        private void CboShowLinksInSelectedIndexChanged(object sender, EventArgs e)
        {
            QAlistViewLinkedItems.Items.Clear();
            if (_vbLinkedItemsHandler != null)
            {
                _vbLinkedItemsHandler.UpdateList();
            }
            UpdateStatusBar();
        }

        /// <summary>
        /// The clicked column becomes both the sort column and the blue header. Refresh repaints
        /// the headers so the colour moves at once. The index is saved on closing.
        /// </summary>
        private void ListViewLinkedItemsColumnClick(object sender, ColumnClickEventArgs e)
        {
            _lvwColumnSorter.SetSortingConditions(e.Column);
            QAlistViewLinkedItems.Sort();
            _sortedColumnIndex = e.Column;
            Refresh();
        }

        private void ListViewLinkedItemsClick(object sender, EventArgs e)
        {
            // Click, KeyDown and KeyUp all recompute buttons, update the status bar and report a
            // click to the handler. A keyboard selection change is therefore reported on both key
            // events.
            if (_ignoreEvent) return;

            SetButtonState();
            UpdateStatusBar();

            if (_vbLinkedItemsHandler != null)
            {
                _vbLinkedItemsHandler.ItemClicked(true);
            }
        }

        private void ListViewLinkedItemsKeyDown(object sender, KeyEventArgs e)
        {
            if (_ignoreEvent) return;

            SetButtonState();
            UpdateStatusBar();

            if (_vbLinkedItemsHandler != null)
            {
                _vbLinkedItemsHandler.ItemClicked(true);
            }
        }

        private void ListViewLinkedItemsKeyUp(object sender, KeyEventArgs e)
        {
            if (_ignoreEvent) return;

            SetButtonState();
            UpdateStatusBar();

            if (_vbLinkedItemsHandler != null)
            {
                _vbLinkedItemsHandler.ItemClicked(true);
            }
        }

        private void ListViewLinkedItemsItemSelectionChanged(object sender, ListViewItemSelectionChangedEventArgs e)
        {
            // Selection changes only update the status bar. Button states follow the click and key
            // handlers instead.
            if (_ignoreEvent) return;

            UpdateStatusBar();

        }

        private void OnDrawItem(object sender, DrawListViewItemEventArgs e)
        {
            // Rows and cells use the default drawing; owner drawing exists only for the headers.
            e.DrawDefault = true;
        }
        private void OnDrawSubItem(object sender, DrawListViewSubItemEventArgs e)
        {
            e.DrawDefault = true;
        }

        private void OnDrawColumnHeader(object sender, DrawListViewColumnHeaderEventArgs e)
        {
            using (StringFormat sf = new StringFormat())
            {
                // Draw the background.
                e.DrawBackground();
                // Draw the text
                using (Font headerFont = new Font(FontFamily.GenericSansSerif, 8, FontStyle.Regular))
                {
                    // Vertical offset for the header text; for example, a 24-pixel-high header
                    // gives (24 - 14) / 2 = 5, and the text starts 2 pixels in from the left.
                    var half = (e.Bounds.Height - 14) / 2;
                    var rect = new Rectangle(e.Bounds.Left + 2, e.Bounds.Top + half, e.Bounds.Width, e.Bounds.Height);
                    e.Graphics.DrawString(e.Header.Text, headerFont,
                        e.ColumnIndex == _sortedColumnIndex ? Brushes.Blue : Brushes.Black, rect, sf);
                }
            }
        }

        #endregion

        /// <summary>
        /// Any failure while saving is logged so that it never stops the form from closing.
        /// </summary>
        private void OnFormClosing(object sender, FormClosingEventArgs evt)
        {
            try
            {
                //Don't save size settings if the form is minimized
                if (WindowState == FormWindowState.Minimized)
                {
                    return;
                }
                SaveSettings();
            }
            catch (Exception ex)
            {
                Log.Error(ex.Message, ex);
            }
        }

        private void QAbtnExportCommentOptions_Click(object sender, EventArgs e)
        {
            try
            {
                // Show the menu below the export comments button
                MenuExportComments.Show(QAbtnExportCommentOptions, new Point(0, QAbtnExportCommentOptions.Height));
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }

        private void QAbtnExportComments_Click(object sender, EventArgs e)
        {
            try
            {
                // Any exception, including one from a missing enhanced handler, is logged and not
                // passed on.
                EnhancedHandler.ExportSelectedCommentsAndContextLinks();
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }

        private void MenuItemExportSelectionOnClick(object sender, EventArgs eventArgs)
        {

            try
            {
                EnhancedHandler.ExportSelectedCommentsAndContextLinks();
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }

        private void MenuItemExportAllOnClick(object sender, EventArgs eventArgs)
        {
            try
            {
                EnhancedHandler.ExportAllCommentsAndContextLinks();
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }

        #region form settings

        /// <summary>
        /// Called from the constructor, so saved widths and the sort column apply before the form
        /// is shown. An unreadable sort value falls back to column 4 only if the store returns the
        /// default given to it.
        /// </summary>
        private void LoadSettings()
        {
            LoadListViewWidth();
            _sortedColumnIndex = SettingsStore.GetInteger(SortedColumnKey, DefaultSortedColumnIndex);
        }

        private void SaveSettings()
        {
            SaveListViewWidth();
            SettingsStore.SetInteger(SortedColumnKey, _sortedColumnIndex);
        }

        /// <summary>
        /// A new dictionary is built from the current widths on every save. Header texts must be
        /// distinct, or Add throws; the error is then logged and no widths are saved.
        /// </summary>
        private void SaveListViewWidth()
        {
            try
            {
                _listViewWidths = new Dictionary<string, int>();
                foreach (ColumnHeader columnHeader in QAlistViewLinkedItems.Columns)
                {
                    _listViewWidths.Add(columnHeader.Text, columnHeader.Width);
                }

                SettingsStore.SaveListViewWidth(_listViewWidths);
            }
            catch (Exception ex)
            {
                Log.Error(ex.Message, ex);
            }
        }

        private void LoadListViewWidth()
        {
            try
            {
                var headers = new List<string>();
                foreach (ColumnHeader columnHeader in QAlistViewLinkedItems.Columns)
                {
                    headers.Add(columnHeader.Text);
                }

                // The store receives every header text plus the designer defaults and returns a
                // width for each text.
                _listViewWidths = SettingsStore.LoadListViewWidth(headers, _defaultSettings);

                foreach (ColumnHeader columnHeader in QAlistViewLinkedItems.Columns)
                {
                    // A header missing from the returned dictionary throws, and the catch logs it.
                    // Columns after that one keep their designer widths.
                    columnHeader.Width = _listViewWidths[columnHeader.Text];
                }
            }
            catch (Exception ex)
            {
                Log.Error(ex.Message, ex);
            }
        }

        #endregion

        /// <summary>
        /// Releases the components container, which owns the tooltip and the export menu, before
        /// the base Form disposes.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code
        //This call is required by the Windows Form Designer.
        private IContainer components = null;

        //NOTE: The following procedure is required by the Windows Form Designer
        //It can be modified using the Windows Form Designer.
        //Do not modify it using the code editor.
        private System.Windows.Forms.ListView QAlistViewLinkedItems;
        /// <summary>
        /// Public, unlike the other controls, so code outside the form can read or set the status
        /// text directly.
        /// </summary>
        public System.Windows.Forms.Label lblFileFullName;
        private System.Windows.Forms.Label lblStartTime;
        private Button QAbtnClose;
        private Button QAbtnHelp;
        private ColumnHeader colHeaderNumber;
        private ColumnHeader colHeaderLinkClass;
        /// <summary>
        /// Matched by header text in AutosizeColumns to get content-based sizing.
        /// </summary>
        private ColumnHeader colHeaderPieceValue;
        private ColumnHeader colHeaderFullItemText;
        private ColumnHeader colHeaderFullAdress;
        private ColumnHeader colHeaderSourceFileName;
        private ColumnHeader colHeaderSourceFullName;
        private ColumnHeader colHeaderSourceContext;
        private ColumnHeader colHeaderCreated;
        private ColumnHeader colHeaderUpdated;
        private ColumnHeader colHeaderSheetName;
        private ColumnHeader colHeaderCellAdress;
        private ColumnHeader colHeaderCellCol;
        private ColumnHeader colHeaderCellRow;
        private Button QAbtnEditDocDefn;
        /// <summary>
        /// Index 0 is handled as "no specific source" throughout the form (GetSourceName,
        /// SourceFileIndex, SetEditDocDefnState).
        /// </summary>
        private ComboBox QAcmbSourceFile;
        private Label lblBySourceFile;
        private ComboBox QAcmbShowLinksIn;
        private Label lblShowLinksIn;
        private Panel panel1;
        private TableLayoutPanel tableLayoutPanel1;
        private Button QAbtnSelectAll;
        private Button QAbtnView;
        private Button QAbtnEdit;
        private Button QAbtnMaxMinWidth;
        private Button QAbtnApprove;
        private Button QAbtnUnlink;
        private Button QAbtnAutoFit;
        private SplitContainer splitContainer1;
        /// <summary>
        /// This button and QAbtnExportCommentOptions are hidden when the handler lacks the enhanced
        /// interface.
        /// </summary>
        private Button QAbtnExportComments;
        private Button QAbtnExportCommentOptions;
        private ToolTip toolTip1;
        /// <summary>
        /// Opened under QAbtnExportCommentOptions. Its two items are wired in the constructor
        /// rather than in InitializeComponent.
        /// </summary>
        private ContextMenuStrip MenuExportComments;
        private ToolStripMenuItem MenuItemExportAll;
        private ToolStripMenuItem MenuItemExportSelection;
        private TableLayoutPanel tableLayoutPanel2;

        /// <summary>
        /// Builds the controls from resources and adds the list columns in the order that the index
        /// constants and MaxLinkedValueLength depend on. It wires most event handlers and makes
        /// QAbtnClose the CancelButton, so Escape clicks it. Reordering the column array changes
        /// which column index 4 and SubItems[2] refer to.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(XLinkedItems));
            this.splitContainer1 = new System.Windows.Forms.SplitContainer();
            this.QAcmbShowLinksIn = new System.Windows.Forms.ComboBox();
            this.lblShowLinksIn = new System.Windows.Forms.Label();
            this.tableLayoutPanel2 = new System.Windows.Forms.TableLayoutPanel();
            this.lblBySourceFile = new System.Windows.Forms.Label();
            this.QAbtnEditDocDefn = new System.Windows.Forms.Button();
            this.QAcmbSourceFile = new System.Windows.Forms.ComboBox();
            this.QAlistViewLinkedItems = new System.Windows.Forms.ListView();
            this.colHeaderNumber = new System.Windows.Forms.ColumnHeader();
            this.colHeaderLinkClass = new System.Windows.Forms.ColumnHeader();
            this.colHeaderPieceValue = new System.Windows.Forms.ColumnHeader();
            this.colHeaderFullItemText = new System.Windows.Forms.ColumnHeader();
            this.colHeaderFullAdress = new System.Windows.Forms.ColumnHeader();
            this.colHeaderSourceFileName = new System.Windows.Forms.ColumnHeader();
            this.colHeaderSourceFullName = new System.Windows.Forms.ColumnHeader();
            this.colHeaderSourceContext = new System.Windows.Forms.ColumnHeader();
            this.colHeaderCreated = new System.Windows.Forms.ColumnHeader();
            this.colHeaderUpdated = new System.Windows.Forms.ColumnHeader();
            this.colHeaderSheetName = new System.Windows.Forms.ColumnHeader();
            this.colHeaderCellAdress = new System.Windows.Forms.ColumnHeader();
            this.colHeaderCellCol = new System.Windows.Forms.ColumnHeader();
            this.colHeaderCellRow = new System.Windows.Forms.ColumnHeader();
            this.lblFileFullName = new System.Windows.Forms.Label();
            this.lblStartTime = new System.Windows.Forms.Label();
            this.QAbtnClose = new System.Windows.Forms.Button();
            this.QAbtnHelp = new System.Windows.Forms.Button();
            this.panel1 = new System.Windows.Forms.Panel();
            this.tableLayoutPanel1 = new System.Windows.Forms.TableLayoutPanel();
            this.QAbtnSelectAll = new System.Windows.Forms.Button();
            this.QAbtnView = new System.Windows.Forms.Button();
            this.QAbtnEdit = new System.Windows.Forms.Button();
            this.QAbtnMaxMinWidth = new System.Windows.Forms.Button();
            this.QAbtnApprove = new System.Windows.Forms.Button();
            this.QAbtnUnlink = new System.Windows.Forms.Button();
            this.QAbtnAutoFit = new System.Windows.Forms.Button();
            this.QAbtnExportComments = new System.Windows.Forms.Button();
            this.QAbtnExportCommentOptions = new System.Windows.Forms.Button();
            this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
            this.MenuExportComments = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.MenuItemExportAll = new System.Windows.Forms.ToolStripMenuItem();
            this.MenuItemExportSelection = new System.Windows.Forms.ToolStripMenuItem();
            ((System.ComponentModel.ISupportInitialize)(this.splitContainer1)).BeginInit();
            this.splitContainer1.Panel1.SuspendLayout();
            this.splitContainer1.Panel2.SuspendLayout();
            this.splitContainer1.SuspendLayout();
            this.tableLayoutPanel2.SuspendLayout();
            this.panel1.SuspendLayout();
            this.tableLayoutPanel1.SuspendLayout();
            this.MenuExportComments.SuspendLayout();
            this.SuspendLayout();
            // 
            // splitContainer1
            // 
            resources.ApplyResources(this.splitContainer1, "splitContainer1");
            this.splitContainer1.Name = "splitContainer1";
            // 
            // splitContainer1.Panel1
            // 
            this.splitContainer1.Panel1.Controls.Add(this.QAcmbShowLinksIn);
            this.splitContainer1.Panel1.Controls.Add(this.lblShowLinksIn);
            // 
            // splitContainer1.Panel2
            // 
            this.splitContainer1.Panel2.Controls.Add(this.tableLayoutPanel2);
            // 
            // QAcmbShowLinksIn
            // 
            this.QAcmbShowLinksIn.FormattingEnabled = true;
            resources.ApplyResources(this.QAcmbShowLinksIn, "QAcmbShowLinksIn");
            this.QAcmbShowLinksIn.Name = "QAcmbShowLinksIn";
            this.QAcmbShowLinksIn.SelectedIndexChanged += new System.EventHandler(this.CboShowLinksInSelectedIndexChanged);
            // 
            // lblShowLinksIn
            // 
            resources.ApplyResources(this.lblShowLinksIn, "lblShowLinksIn");
            this.lblShowLinksIn.Name = "lblShowLinksIn";
            // 
            // tableLayoutPanel2
            // 
            resources.ApplyResources(this.tableLayoutPanel2, "tableLayoutPanel2");
            this.tableLayoutPanel2.Controls.Add(this.lblBySourceFile, 0, 0);
            this.tableLayoutPanel2.Controls.Add(this.QAbtnEditDocDefn, 2, 0);
            this.tableLayoutPanel2.Controls.Add(this.QAcmbSourceFile, 1, 0);
            this.tableLayoutPanel2.Name = "tableLayoutPanel2";
            // 
            // lblBySourceFile
            // 
            resources.ApplyResources(this.lblBySourceFile, "lblBySourceFile");
            this.lblBySourceFile.Name = "lblBySourceFile";
            // 
            // QAbtnEditDocDefn
            // 
            resources.ApplyResources(this.QAbtnEditDocDefn, "QAbtnEditDocDefn");
            this.QAbtnEditDocDefn.Name = "QAbtnEditDocDefn";
            this.QAbtnEditDocDefn.UseVisualStyleBackColor = true;
            this.QAbtnEditDocDefn.Click += new System.EventHandler(this.QAbtnEditDocDefnClick);
            // 
            // QAcmbSourceFile
            // 
            resources.ApplyResources(this.QAcmbSourceFile, "QAcmbSourceFile");
            this.QAcmbSourceFile.FormattingEnabled = true;
            this.QAcmbSourceFile.Name = "QAcmbSourceFile";
            this.QAcmbSourceFile.SelectedIndexChanged += new System.EventHandler(this.CboSourceFileSelectedIndexChanged);
            // 
            // QAlistViewLinkedItems
            // 
            resources.ApplyResources(this.QAlistViewLinkedItems, "QAlistViewLinkedItems");
            this.QAlistViewLinkedItems.AutoArrange = false;
            this.QAlistViewLinkedItems.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.colHeaderNumber,
            this.colHeaderLinkClass,
            this.colHeaderPieceValue,
            this.colHeaderFullItemText,
            this.colHeaderFullAdress,
            this.colHeaderSourceFileName,
            this.colHeaderSourceFullName,
            this.colHeaderSourceContext,
            this.colHeaderCreated,
            this.colHeaderUpdated,
            this.colHeaderSheetName,
            this.colHeaderCellAdress,
            this.colHeaderCellCol,
            this.colHeaderCellRow});
            this.QAlistViewLinkedItems.HideSelection = false;
            this.QAlistViewLinkedItems.Name = "QAlistViewLinkedItems";
            this.QAlistViewLinkedItems.Sorting = System.Windows.Forms.SortOrder.Ascending;
            this.QAlistViewLinkedItems.UseCompatibleStateImageBehavior = false;
            this.QAlistViewLinkedItems.View = System.Windows.Forms.View.Details;
            this.QAlistViewLinkedItems.ColumnClick += new System.Windows.Forms.ColumnClickEventHandler(this.ListViewLinkedItemsColumnClick);
            this.QAlistViewLinkedItems.ItemSelectionChanged += new System.Windows.Forms.ListViewItemSelectionChangedEventHandler(this.ListViewLinkedItemsItemSelectionChanged);
            this.QAlistViewLinkedItems.Click += new System.EventHandler(this.ListViewLinkedItemsClick);
            this.QAlistViewLinkedItems.KeyDown += new System.Windows.Forms.KeyEventHandler(this.ListViewLinkedItemsKeyDown);
            this.QAlistViewLinkedItems.KeyUp += new System.Windows.Forms.KeyEventHandler(this.ListViewLinkedItemsKeyUp);
            // 
            // colHeaderNumber
            // 
            this.colHeaderNumber.Tag = "NONE";
            resources.ApplyResources(this.colHeaderNumber, "colHeaderNumber");
            // 
            // colHeaderLinkClass
            // 
            this.colHeaderLinkClass.Tag = "LinkClass";
            resources.ApplyResources(this.colHeaderLinkClass, "colHeaderLinkClass");
            // 
            // colHeaderPieceValue
            // 
            this.colHeaderPieceValue.Tag = "PieceValue";
            resources.ApplyResources(this.colHeaderPieceValue, "colHeaderPieceValue");
            // 
            // colHeaderFullItemText
            // 
            this.colHeaderFullItemText.Tag = "FullItemText";
            resources.ApplyResources(this.colHeaderFullItemText, "colHeaderFullItemText");
            // 
            // colHeaderFullAdress
            // 
            this.colHeaderFullAdress.Tag = "FullAdress";
            resources.ApplyResources(this.colHeaderFullAdress, "colHeaderFullAdress");
            // 
            // colHeaderSourceFileName
            // 
            this.colHeaderSourceFileName.Tag = "SourceFileName";
            resources.ApplyResources(this.colHeaderSourceFileName, "colHeaderSourceFileName");
            // 
            // colHeaderSourceFullName
            // 
            this.colHeaderSourceFullName.Tag = "SourceFullName";
            resources.ApplyResources(this.colHeaderSourceFullName, "colHeaderSourceFullName");
            // 
            // colHeaderSourceContext
            // 
            this.colHeaderSourceContext.Tag = "SourceContext";
            resources.ApplyResources(this.colHeaderSourceContext, "colHeaderSourceContext");
            // 
            // colHeaderCreated
            // 
            this.colHeaderCreated.Tag = "Created";
            resources.ApplyResources(this.colHeaderCreated, "colHeaderCreated");
            // 
            // colHeaderUpdated
            // 
            this.colHeaderUpdated.Tag = "Updated";
            resources.ApplyResources(this.colHeaderUpdated, "colHeaderUpdated");
            // 
            // colHeaderSheetName
            // 
            this.colHeaderSheetName.Tag = "SheetName";
            resources.ApplyResources(this.colHeaderSheetName, "colHeaderSheetName");
            // 
            // colHeaderCellAdress
            // 
            this.colHeaderCellAdress.Tag = "CellAdress";
            resources.ApplyResources(this.colHeaderCellAdress, "colHeaderCellAdress");
            // 
            // colHeaderCellCol
            // 
            this.colHeaderCellCol.Tag = "CellCol";
            resources.ApplyResources(this.colHeaderCellCol, "colHeaderCellCol");
            // 
            // colHeaderCellRow
            // 
            this.colHeaderCellRow.Tag = "CellRow";
            resources.ApplyResources(this.colHeaderCellRow, "colHeaderCellRow");
            // 
            // lblFileFullName
            // 
            this.lblFileFullName.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            resources.ApplyResources(this.lblFileFullName, "lblFileFullName");
            this.lblFileFullName.Name = "lblFileFullName";
            // 
            // lblStartTime
            // 
            this.lblStartTime.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            resources.ApplyResources(this.lblStartTime, "lblStartTime");
            this.lblStartTime.Name = "lblStartTime";
            // 
            // QAbtnClose
            // 
            resources.ApplyResources(this.QAbtnClose, "QAbtnClose");
            this.QAbtnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.QAbtnClose.Name = "QAbtnClose";
            this.QAbtnClose.UseVisualStyleBackColor = true;
            this.QAbtnClose.Click += new System.EventHandler(this.QAbtnCloseClick);
            // 
            // QAbtnHelp
            // 
            resources.ApplyResources(this.QAbtnHelp, "QAbtnHelp");
            this.QAbtnHelp.Name = "QAbtnHelp";
            this.QAbtnHelp.UseVisualStyleBackColor = true;
            this.QAbtnHelp.Click += new System.EventHandler(this.QAbtnHelpClick);
            // 
            // panel1
            // 
            resources.ApplyResources(this.panel1, "panel1");
            this.panel1.Controls.Add(this.splitContainer1);
            this.panel1.Name = "panel1";
            // 
            // tableLayoutPanel1
            // 
            resources.ApplyResources(this.tableLayoutPanel1, "tableLayoutPanel1");
            this.tableLayoutPanel1.Controls.Add(this.lblFileFullName, 0, 0);
            this.tableLayoutPanel1.Controls.Add(this.lblStartTime, 1, 0);
            this.tableLayoutPanel1.Name = "tableLayoutPanel1";
            // 
            // QAbtnSelectAll
            // 
            resources.ApplyResources(this.QAbtnSelectAll, "QAbtnSelectAll");
            this.QAbtnSelectAll.Name = "QAbtnSelectAll";
            this.QAbtnSelectAll.UseVisualStyleBackColor = true;
            this.QAbtnSelectAll.Click += new System.EventHandler(this.QAbtnSelectAllClick);
            // 
            // QAbtnView
            // 
            resources.ApplyResources(this.QAbtnView, "QAbtnView");
            this.QAbtnView.Name = "QAbtnView";
            this.QAbtnView.UseVisualStyleBackColor = true;
            this.QAbtnView.Click += new System.EventHandler(this.QAbtnViewClick);
            // 
            // QAbtnEdit
            // 
            resources.ApplyResources(this.QAbtnEdit, "QAbtnEdit");
            this.QAbtnEdit.Name = "QAbtnEdit";
            this.QAbtnEdit.UseVisualStyleBackColor = true;
            this.QAbtnEdit.Click += new System.EventHandler(this.QAbtnEditClick);
            // 
            // QAbtnMaxMinWidth
            // 
            resources.ApplyResources(this.QAbtnMaxMinWidth, "QAbtnMaxMinWidth");
            this.QAbtnMaxMinWidth.Name = "QAbtnMaxMinWidth";
            this.QAbtnMaxMinWidth.UseCompatibleTextRendering = true;
            this.QAbtnMaxMinWidth.UseVisualStyleBackColor = true;
            this.QAbtnMaxMinWidth.Click += new System.EventHandler(this.QAbtnMaxMinWidthClick);
            // 
            // QAbtnApprove
            // 
            resources.ApplyResources(this.QAbtnApprove, "QAbtnApprove");
            this.QAbtnApprove.Name = "QAbtnApprove";
            this.QAbtnApprove.UseVisualStyleBackColor = true;
            this.QAbtnApprove.Click += new System.EventHandler(this.QAbtnApproveClick);
            // 
            // QAbtnUnlink
            // 
            resources.ApplyResources(this.QAbtnUnlink, "QAbtnUnlink");
            this.QAbtnUnlink.Name = "QAbtnUnlink";
            this.QAbtnUnlink.UseVisualStyleBackColor = true;
            this.QAbtnUnlink.Click += new System.EventHandler(this.QAbtnUnlinkClick);
            // 
            // QAbtnAutoFit
            // 
            resources.ApplyResources(this.QAbtnAutoFit, "QAbtnAutoFit");
            this.QAbtnAutoFit.Name = "QAbtnAutoFit";
            this.QAbtnAutoFit.UseVisualStyleBackColor = true;
            this.QAbtnAutoFit.Click += new System.EventHandler(this.QAbtnAutoFitClick);
            // 
            // QAbtnExportComments
            // 
            resources.ApplyResources(this.QAbtnExportComments, "QAbtnExportComments");
            this.QAbtnExportComments.Name = "QAbtnExportComments";
            this.toolTip1.SetToolTip(this.QAbtnExportComments, resources.GetString("QAbtnExportComments.ToolTip"));
            this.QAbtnExportComments.UseVisualStyleBackColor = true;
            this.QAbtnExportComments.Click += new System.EventHandler(this.QAbtnExportComments_Click);
            // 
            // QAbtnExportCommentOptions
            // 
            resources.ApplyResources(this.QAbtnExportCommentOptions, "QAbtnExportCommentOptions");
            this.QAbtnExportCommentOptions.Name = "QAbtnExportCommentOptions";
            this.QAbtnExportCommentOptions.UseVisualStyleBackColor = true;
            this.QAbtnExportCommentOptions.Click += new System.EventHandler(this.QAbtnExportCommentOptions_Click);
            // 
            // MenuExportComments
            // 
            this.MenuExportComments.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.MenuItemExportAll,
            this.MenuItemExportSelection});
            this.MenuExportComments.Name = "MenuExportComments";
            resources.ApplyResources(this.MenuExportComments, "MenuExportComments");
            // 
            // MenuItemExportAll
            // 
            this.MenuItemExportAll.Name = "MenuItemExportAll";
            resources.ApplyResources(this.MenuItemExportAll, "MenuItemExportAll");
            // 
            // MenuItemExportSelection
            // 
            this.MenuItemExportSelection.Name = "MenuItemExportSelection";
            resources.ApplyResources(this.MenuItemExportSelection, "MenuItemExportSelection");
            // 
            // QAwndLinkedItems
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.QAbtnClose;
            this.Controls.Add(this.QAbtnExportCommentOptions);
            this.Controls.Add(this.QAbtnExportComments);
            this.Controls.Add(this.QAbtnHelp);
            this.Controls.Add(this.QAbtnClose);
            this.Controls.Add(this.QAbtnSelectAll);
            this.Controls.Add(this.QAbtnView);
            this.Controls.Add(this.QAbtnEdit);
            this.Controls.Add(this.QAbtnMaxMinWidth);
            this.Controls.Add(this.QAbtnApprove);
            this.Controls.Add(this.QAbtnUnlink);
            this.Controls.Add(this.QAbtnAutoFit);
            this.Controls.Add(this.tableLayoutPanel1);
            this.Controls.Add(this.panel1);
            this.Controls.Add(this.QAlistViewLinkedItems);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "QAwndLinkedItems";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.OnFormClosing);
            this.splitContainer1.Panel1.ResumeLayout(false);
            this.splitContainer1.Panel1.PerformLayout();
            this.splitContainer1.Panel2.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.splitContainer1)).EndInit();
            this.splitContainer1.ResumeLayout(false);
            this.tableLayoutPanel2.ResumeLayout(false);
            this.tableLayoutPanel2.PerformLayout();
            this.panel1.ResumeLayout(false);
            this.tableLayoutPanel1.ResumeLayout(false);
            this.MenuExportComments.ResumeLayout(false);
            this.ResumeLayout(false);

        }
        #endregion

        /// <summary>
        /// Explicit interface implementation that forwards to the Form's own Hide.
        /// </summary>
        void IXLinkedItemsForm.Hide()
        {
            Hide();
        }

        /// <summary>
        /// Forwards to the Form's Visible. Setting it true shows the form modelessly, unlike the
        /// ShowDialog path in InitLinkedItemsForm.
        /// </summary>
        bool IXLinkedItemsForm.Visible
        {
            get { return Visible; }
            set { Visible = value; }
        }
    }
}
