using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Linq;
using System.Windows.Input;
using BelreVo.TaskPane.RalroMex;
using DMInterfaces;
using BelreVo.TaskPane.Lib;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.Excel;


namespace BelreVo.TaskPane.Panes.Detail.ViewModels
{
    /// <summary>
    /// The view model for displaying SDM data in Detail Page
    /// </summary>
    public class SDMLinkInfoViewModel : ViewModelBase
    {
        #region Fields

        private SdmLinkInfo LinkInfo { get; set; }
        
        private ICommentController _commentController;

        #endregion

        #region hidden worksheet name

        private const string SDMHiddenWorksheetName = "XLinkMeta";

        #endregion

        #region Presentation Logic

        /// <summary>
        /// Initializes a new instance of the SDMLinkInfoViewModel class.
        /// </summary>
        public SDMLinkInfoViewModel()
        {
            IsExpanded = false;                 // start off collapsed
            LinkedItemsInCell = new ObservableCollection<SDMLinkPartViewModel>();
            Comments = new ObservableCollection<CommentEntryViewModel>();
            Comments.CollectionChanged += CommentsOnCollectionChanged;
        }

        private bool _isExpanded;

        
        public ICommand AddCommentCommand => new RelayCommand(AddComment);

        public bool IsExpanded
        {
            get => _isExpanded;
            set
            {
                _isExpanded = value;
                OnPropertyChanged("IsExpanded");
            }
        }

        private bool _saveSDMExpanderState;
        private bool _shouldReExpandState;
        /// <summary>
        /// Rebuilds the pane from the active cell and returns true only when at least one
        /// non-comment link sits in that cell. Any exception is logged and reported as false.
        /// </summary>
        public bool ValidateSDMAndUpdateViewModel()
        {
            try
            {
                // clear the fct
                IsSDMExpanded = false;
                // Comments are cleared before the early exits, so a cell with no links never shows
                // the previous cell's comments.
                ClearComments();

                // if there is no active cel some of the logic below will throw null exceptions
                // get out, without this check - excel will start to crash 
                if (Globals.ExcelApplication.HasActiveCell == false ||
                    Globals.ExcelApplication.ActiveCellValue == "")
                    return false;

                // get the list of sdm items
                var linksInCell = RefreshLinkInfo();

                // if no items - nothing to do
                if (linksInCell == null || linksInCell.Count == 0)
                    return false;

                // now process them
                var linkedItemsInCell = false;
                // The first link found in the active cell replaces the old part list and cell
                // text. Links for other cells are skipped; when none match, the old parts are cleared.
                var firstSdmLink = true;

                // for each sdm string in the list look for ones that are in the active cell
                for (var i = 0; i < linksInCell.Count; i++)
                {
                    // The index into the workbook-wide list, plus one, becomes the part index
                    // passed on to the change-source call, so it must be taken before any
                    // filtering.
                    var linkInfo = linksInCell[i];

                    // is this item is a comment?
                    if (linkInfo is ILinkedItemComment)
                    {
                        var commentInfo = linkInfo as ILinkedItemComment;
                        // Only the first non-null controller is kept. Later calls still subscribe
                        // that same controller again, so one removal can raise the handler more
                        // than once.
                        RegisterCommentController(commentInfo.CommentController);
                        Comments.Add(new CommentEntryViewModel(commentInfo, _commentController));
                        continue;
                    }

                    // otherwise this is an sdm
                    var curInfo = new SdmLinkInfo(linksInCell[i]);
                    RegisterCommentController(curInfo.CommentController);

                    // active cell only
                    if (curInfo.CellAddress == Globals.ExcelApplication.ActiveCellAddress)
                    {
                        // if this is the first one in - clear the old stuff out
                        if (firstSdmLink)
                        {
                            CellContents = curInfo.FullItemText;
                            LinkedItemsInCell.Clear();
                            firstSdmLink = false;
                        }

                        // Example: a match at position 0 of the list gets part index 1.
                        AddLinkedItemToCurCollection(curInfo, i + 1);
                        linkedItemsInCell = true;
                    }
                }

                if (!linkedItemsInCell)
                {
                    LinkedItemsInCell.Clear();
                    CellContents = string.Empty;
                    return false;
                }

                // Sorting and expanding run only when something matched.
                SortLinkedParts();
            
                // preserve collapse/expand state
                SetExpandCollapse(_isExpanded);

                // popup last if there is anything to display
                IsSDMExpanded = true;

                TPLogger.LogSidebarEvent("RalroMexExcel.DisplaySDMLink");
                return linkedItemsInCell;
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
                return false;
            }
        }

        /// <summary>
        /// A light check on the active cell only, with no pane state touched. A blank cell fails
        /// before the link source is queried.
        /// </summary>
        public static bool IsSdmFormulaSelected()
        {
            try
            {
                // just must have an active selected cell that is an SDM formula to pass this, don't validate the DM connection
                if (string.IsNullOrWhiteSpace(Globals.ExcelApplication.ActiveCellValue))
                    return false;

                // Unless the setting turns it off, the workbook must hold the hidden sheet and the
                // cell must lie in a named range before any link lookup is made.
                if (!ReadOnlySettings.DisableSDMSheetCheck)
                {
                    // check to see if the hidden SDM worksheet exists, which would indicate that the file was an SDM file
                    if (!Globals.ExcelApplication.WorksheetExists(SDMHiddenWorksheetName) ||
                        !Globals.ExcelApplication.IsActiveCellInNamedRange)
                    {
                        return false;
                    }
                }

                // get the list of sdm items
                var linksInCell = RefreshLinkInfo();

                if (linksInCell == null)
                    return false;
                return ValidateSDMLinks(linksInCell);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
            return false;
        }

        public static bool ValidateSDMLinks(List<object> linksInCell)
        {
            // An empty list fails at once. Otherwise any entry whose address equals the active
            // cell passes, and comment entries are wrapped as links too.
            if (linksInCell.Count == 0 || !Globals.ExcelApplication.HasActiveCell) return false;

            for (int i = 0; i < linksInCell.Count; i++)
            {
                SdmLinkInfo curInfo = new SdmLinkInfo(linksInCell[i]);

                // is an active cell
                if (curInfo.CellAddress == Globals.ExcelApplication.ActiveCellAddress)
                    return true;
            }
            return false;
        }

        /// <summary>
        /// Sets Expander Open or Closed, when opened show all of the parts
        /// </summary>
        public void SetExpandCollapse(bool expand)
        {
            IsExpanded = expand;

            // open or close all of the parts 
            foreach (var item in LinkedItemsInCell)
            {
                item.ItIsExpanded = expand;
            }
        }


        // Save the expander state of ALL expanders - including the container for this expander
        
        public void SaveAndCollapseExpandersState()
        {
            // Saves the container state and collapses it. The flag makes only the next restore
            // act, so a second restore cannot reapply a stale value.
            _saveSDMExpanderState = IsSDMExpanded;
            if (IsSDMExpanded) IsSDMExpanded = false; 
            _shouldReExpandState = true;
        }

        
        public void RestoreExpanderState()
        {
            if (!_shouldReExpandState) return; 
            _shouldReExpandState = false;
            IsSDMExpanded = _saveSDMExpanderState;
        }

        private bool _IsSDMExpanded;

        public bool IsSDMExpanded
        {
            get => _IsSDMExpanded;
            set
            {
                // Raises a change only on a real change, so repeated false/true writes during a
                // refresh notify just once each.
                if (_IsSDMExpanded != value)
                {
                    _IsSDMExpanded = value;
                    OnPropertyChanged("IsSDMExpanded");
                }
            }
        }

        private string _cellContents;
        public string CellContents
        {
            get => _cellContents;
            set
            {
                _cellContents = value;
                OnPropertyChanged("CellContents");
            }
        }

        #endregion

        #region Data Objects

        public bool AnyComments => Comments != null && Comments.Count > 0;

        private ObservableCollection<SDMLinkPartViewModel> _linkedItemsInCell;

        public ObservableCollection<SDMLinkPartViewModel> LinkedItemsInCell
        {
            get => _linkedItemsInCell;
            set
            {
                _linkedItemsInCell = value;
                OnPropertyChanged("LinkedItemsInCell");
            }
        }

        private ObservableCollection<CommentEntryViewModel> _comments;

        public ObservableCollection<CommentEntryViewModel> Comments
        {
            get => _comments;
            set
            {
                _comments = value;
                OnPropertyChanged("Comments");
            }
        }
        
        /// <summary>
        /// Unsubscribes before dropping the controller, so a discarded controller cannot keep
        /// removing entries from the new list.
        /// </summary>
        private void ClearComments()
        {
            if (_commentController != null)
            {
                _commentController.Comments.CollectionChanged -= SourceCommentsOnCollectionChanged;
                _commentController = null;
            }
            Comments.Clear();
        }
        
        private void CommentsOnCollectionChanged(object sender, NotifyCollectionChangedEventArgs notifyCollectionChangedEventArgs)
        {
            OnPropertyChanged("AnyComments");
        }

        private void RegisterCommentController(ICommentController controller)
        {
            try
            {
                _commentController = _commentController ?? controller;
                if (_commentController != null)
                    _commentController.Comments.CollectionChanged += SourceCommentsOnCollectionChanged;
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Returns null when there is no connection or the call fails. Callers treat null as having
        /// no links.
        /// </summary>
        private static List<object> RefreshLinkInfo()
        {
            try
            {
                // get all of the sdm links
                DMCOMOffice dmCOMOffice = new DMCOMOffice();
                if (!dmCOMOffice.IsConnected()) return null;

                /* Returns fully qualified information on each link regardless of scope or workbook placement Applicable to 2010+ */
                var returnValue = (List<object>) dmCOMOffice.DMXLinkExportLinkInfoFromWkb();
                
                return returnValue;
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
                return null;
            }
        }

        private void AddLinkedItemToCurCollection(SdmLinkInfo sdmLinkInfo, int partIdx)
        {
            try
            {
                LinkInfo = sdmLinkInfo;
                // Mutates the shared link info in place, so the slug is prepended once on every
                // build.
                LinkInfo.SourceContext = SourceContextString(sdmLinkInfo);
                LinkInfo.PartIndex = partIdx;

                LinkedItemsInCell.Add(new SDMLinkPartViewModel(LinkInfo));
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private void SourceCommentsOnCollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            // Only removals from the source are mirrored, and only the first removed item is used.
            // Adds on the source are not reflected here.
            if (e.Action != NotifyCollectionChangedAction.Remove) return;

            // remove comments in comment view model collection
            var itemRemoved = e.OldItems[0];
            var q = from comment in Comments where comment.Source == itemRemoved select comment;
            var removeItem = q.FirstOrDefault();
            if (removeItem != null)
            {
                Comments.Remove(removeItem);
            }
        }

        /// <summary>
        /// Sorts the SDM parts
        /// </summary>
        private void SortLinkedParts()
        {
            try
            {
                // verify not null
                if (LinkedItemsInCell == null) return;

                // verify more than one
                if (LinkedItemsInCell.Count < 2) return;

                // sort the collection using PartStart as sort key
                LinkedItemsInCell = new ObservableCollection<SDMLinkPartViewModel>(LinkedItemsInCell.OrderBy(x => x.PartStart));

                // move context links to the end
                var commentLinks = 0;
                // Keyed by a running count, so context links keep their sorted order when they are
                // moved to the end.
                var movePartLinks = new Dictionary<int, SDMLinkPartViewModel>();
                foreach (var item in LinkedItemsInCell)
                {
                    if (!item.IsContextLink) continue;
                    movePartLinks.Add(commentLinks, item);
                    commentLinks++;
                }

                if (movePartLinks.Count <= 0) return;
                commentLinks = 0;
                while (commentLinks < movePartLinks.Count)
                {
                    LinkedItemsInCell.Remove(movePartLinks[commentLinks]);
                    LinkedItemsInCell.Add(movePartLinks[commentLinks]);
                    commentLinks++;
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Adds an empty comment through the controller and opens it in edit mode right away.
        /// </summary>
        private void AddComment(object o)
        {
            if (_commentController == null)
            {
                TPLogger.Error("Failed to obtain comment controller from the cell.");
                return;
            }
            // add the new comment to this list
            var curComment = _commentController.AddComment(string.Empty);
            Comments.Add(new CommentEntryViewModel(curComment, _commentController)
                { IsInEditMode = true});
        }

        #endregion

        #region Helpers

        /// <summary>
        /// Walks back from two characters before the piece start and takes the first non-space
        /// character, stopping at index 1, so index 0 (the '=') is never read. Example: in "=X
        /// ABC" with the piece starting at 4, this scans index 2 then 1 and yields "X".
        /// </summary>
        private string SourceContextString(SdmLinkInfo LinkPartInfo)
        {
            try
            {
                var propertySlug = "";
                for (var p = LinkPartInfo.PieceStart - 2; p >= 1; p--)
                {
                    if (LinkPartInfo.FullItemText[p] != ' ')
                    {
                        propertySlug = LinkPartInfo.FullItemText[p].ToString();
                        break;
                    }
                }
                return propertySlug + LinkPartInfo.SourceContext;
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
                return "";
            }
        }

        #endregion
    }
}
