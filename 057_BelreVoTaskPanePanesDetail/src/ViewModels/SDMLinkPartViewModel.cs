/*
 * Wraps one SDM link part for the detail pane. The constructor sorts the part into regular,
 * context or broken from its link class, and the bindable getters read straight from the shared
 * SdmLinkInfo. Lazily built commands then act on that same object. Context editing is a small
 * state cycle: EditContext turns IsInContextEditMode on, and either committing SrcContext or
 * losing keyboard focus on the edit box turns it off. RestoreBrokenLink rewrites the active cell
 * formula with the part's stored value in place of its reference, between UndoConnector.BeginUndo
 * and EndUndo.
 */
using System;
using System.Windows.Input;
using DMInterfaces;
using BelreVo.Utilities.Atlas;
using BelreVo.TaskPane.RalroMex;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.Detail.Properties;


namespace BelreVo.TaskPane.Panes.Detail.ViewModels
{
    /// <summary>
    /// 
    /// An SDM formula will have an '=' sign at the beginning, followed 
    ///  by one or more <part>, preceded by a <property> as applicable.
    /// <part> content is in <itemtext> tags. This xml snippet is:
    /// 
    /// <pieceinfo>
    ///		<pieceindex value="2" orderindex="1"/>
    ///		<propertyslug>PS</propertyslug>
    ///		<piecestart>2</piecestart>
    ///		<pieceend>18</pieceend>
    ///		<pieceexternal>SGNL147308/3</pieceexternal>
    ///		<pieceinternal>PS</pieceinternal>
    ///		<pieceinternalc>1,0
    ///			<pieceitemckey></pieceitemckey>
    ///			<pieceitemcforcedkey>3</pieceitemcforcedkey>
    ///			<pieceitemckeytypeid>1</pieceitemckeytypeid>
    ///			<pieceitemresolution>1.1203279954E+009</pieceitemresolution>
    ///			<pieceitemcstatus>0</pieceitemcstatus>
    ///			<pieceitemcstatustext>0</pieceitemcstatustext>
    ///			<pieceitemcdatatype>0</pieceitemcdatatype>
    ///		</pieceinternalc>
    ///		<pieceauto>[[2/2]/0'6'PS]</pieceauto>
    ///		<piecevalue>78.8378681333333</piecevalue>
    ///		<piecereturntype>4</piecereturntype>
    ///	   </pieceinfo>
    ///
    /// 
    /// Where pieceinternalc and the associated item attributes contain
    /// information needed to retrieve the actual value.
    /// 
    /// This class defines a view model
    ///   for one or more part of this sort, 
    ///   associated function(s) used to interact with these part instances
    ///   associated key/value properties used in UI data binding
    /// </summary>
    public class SDMLinkPartViewModel : ViewModelBase
    {
        /// <summary>
        /// This object is shared with the parent SDMLinkInfoViewModel. The parent has already
        /// prefixed SourceContext with the nearest non-space character before the part, and set
        /// PartIndex to the part's 1-based position in the workbook's exported link list.
        /// </summary>
        private readonly SdmLinkInfo _linkPart;
               
        public SDMLinkPartViewModel(SdmLinkInfo SDMLinkPart)
        {
            _linkPart = SDMLinkPart;
            // Any link class other than the three handled below leaves all three flags at false,
            // so the part counts as none of regular, context or broken.
            switch (SDMLinkPart.LinkClass)
            {
                case "":
                    IsBrokenLink =
                    IsContextLink = false;
                    IsRegularLink = true;
                    break;
                case "*":
                    IsBrokenLink = IsRegularLink = false;
                    IsContextLink = true;
                    break;
                case "?":
                    IsContextLink = IsRegularLink = false;
                    IsBrokenLink = true;
                    break;
            }

            // The part starts collapsed; the parent's SetExpandCollapse later sets every part to
            // the pane's preserved expand state.
            _ItIsExpanded = false;
        }
        private const string ClickToViewSourceTxt = "Click to view the source document";
        private const string BrokenLinkTxt = "Broken Link: ";

        /// <summary>
        /// RestoreBrokenLink passes one-character substrings here. Wherever one of these six
        /// characters appears after the leading position, it ends a formula part. A null argument
        /// throws inside Equals, is logged, and counts as not an operator.
        /// </summary>
        private bool IsFormulaOperator(string chr)
        {
            try
            {
                return chr.Equals("=") || chr.Equals("+") || chr.Equals("-") || chr.Equals("/") || chr.Equals("*") ||
                       chr.Equals("&");
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
                return false;
            }
        }

        #region Public bindable properties

        /// <summary>
        /// Builds a new two-entry array on each read, pairing the edit-context command with the
        /// change-source command.
        /// </summary>
        public EditMenuOption[] MenuOptions
        {
            get
            {
                EditMenuOption[] ret =
                {   new EditMenuOption(Resources.EditDataLabel,EditContext),
                    new EditMenuOption(Resources.ChangeData,EditLinkSource)
                };
                return ret;
            }
        }

        /// <summary>
        /// A single-entry variant that offers only the change-source command.
        /// </summary>
        public EditMenuOption[] ContextLinkMenuOptions
        {
            get
            {
                EditMenuOption[] ret =
                {
                    new EditMenuOption(Resources.ChangeData,EditLinkSource)
                };
                return ret;
            }
        }

        private bool _isInContextEditMode;
        public bool IsInContextEditMode
        {
            get => _isInContextEditMode;
            set
            {
                _isInContextEditMode = value;
                OnPropertyChanged("IsInContextEditMode");
            }
        }

        private bool _isContextEditTextBoxKeyboardFocused;
        /// <summary>
        /// Setting this to false also leaves context edit mode. No change notification is raised
        /// for this property itself.
        /// </summary>
        public bool IsContextEditTextBoxKeyboardFocused
        {
            get => _isContextEditTextBoxKeyboardFocused;
            set
            {
                _isContextEditTextBoxKeyboardFocused = value;
                // exit context edit mode when the context edit text box loses keyboard focus
                if (!value)
                    IsInContextEditMode = false;
            }
        }

        public string SrcContext
        {
            get => _linkPart.SourceContext;
            // The new context is written to the shared SdmLinkInfo and persisted with
            // SaveLinkInfoToWorkbook before edit mode ends. If the save throws, the view stays in
            // edit mode and no notification is raised.
            set
            {
                _linkPart.SourceContext = value;
                _linkPart.SaveLinkInfoToWorkbook();

                // toggle back to view mode after the user enters the new context
                IsInContextEditMode = false;
                OnPropertyChanged("SrcContext");
            }
        }

        /// <summary>
        /// Context parts show the raw PieceValue. Regular and broken parts show Excel's formatted
        /// form of it, shortened to fit.
        /// </summary>
        public string Value
        {
            get
            {
                var value = _linkPart.PieceValue;
                if (IsRegularLink || IsBrokenLink)
                {
                    value = Globals.ExcelApplication.FormattedString(value);
                    // Values longer than 13 characters are cut to 12 plus an ellipsis. For
                    // example, if FormattedString returns 78.8378681333333 (16 characters), the
                    // display is 78.837868133... (15 characters).
                    if (value.Length > 13)
                    {
                        // limit length to fit in the UI
                        value = value.Substring(0, 12) + "...";
                    }
                }

                return value;
            }
        }

        public string SrcFile
        {
            get
            {
                return _linkPart.SourceDisplayName;
            }
        }

        public string SrcFileFull
        {
            get { return _linkPart.SourceFullName; }
        }

        public string DateCreated
        {
            get { return _linkPart.Created; }
        }

        /// <summary>
        /// The parent's SortLinkedParts orders parts by this start position in the cell text, then
        /// moves context links to the end.
        /// </summary>
        public int PartStart
        {
            get { return _linkPart.PieceStart; }
        }

        public string ToolTipNormalLink
        {
            get { return ClickToViewSourceTxt + "\n\n" + _linkPart.PieceValue; }
        }

        public string ToolTipContextLink
        {
            get { return ClickToViewSourceTxt + "\n\n" + _linkPart.PieceValue; }
        }

        public string BrokenLinkTitle 
        {
            get { return BrokenLinkTxt + _linkPart.FullItemText; }
        }

        public bool IsRegularLink { get; set; }

        public bool IsContextLink { get; set; }

        public bool IsBrokenLink { get; set; }

        private bool _ItIsExpanded;

        public bool ItIsExpanded
        {
            get => _ItIsExpanded;
            set
            {
                _ItIsExpanded = value;
                OnPropertyChanged("ItIsExpanded");
            }
        }

        #endregion

        #region Commands

        private ICommand _viewLinkSource;

        /// <summary>
        /// The command is created on first read and cached, so every binding shares one instance.
        /// Failures from ViewSource are logged instead of thrown.
        /// </summary>
        public ICommand ViewLinkSource
        {
            get
            {
                if (_viewLinkSource == null)
                {
                    _viewLinkSource = new RelayCommand(delegate(object o)
                    {
                        try
                        {
                            _linkPart.LinkedPart.ViewSource(false);
                            TPLogger.LogSidebarEvent("RalroMexExcel.ViewSource");
                        }
                        catch (Exception ex)
                        {
                            TPLogger.Error(ex);
                        }});
                }
                return _viewLinkSource;
            }
        }

        private ICommand _editLinkSource;

        public ICommand EditLinkSource
        {
            get
            {
                if (_editLinkSource == null)
                {
                    _editLinkSource = new RelayCommand(delegate(object o)
                    {
                        try
                        {
                            // double click to edit link source - same as choose source from menu
                            DMCOMOffice oDM = new DMCOMOffice();
                            // XLinkEditSource takes 1 for a context link and 0 otherwise, plus the
                            // part's PartIndex. The EditSource event is logged whether or not the
                            // connection check passed.
                            if (oDM.IsConnected())
                            {
                                /* Displays the ChangeSource dialog box and allows the user to select a new source Applicable to 2010+ */
                                if (IsContextLink)
                                {
                                    oDM.XLinkEditSource(1, _linkPart.PartIndex);
                                }
                                else
                                {
                                    oDM.XLinkEditSource(0, _linkPart.PartIndex);
                                }
                            }
                            else
                                TPLogger.Error(Resources.CannotConnectMsg);
                            TPLogger.LogSidebarEvent("RalroMexExcel.EditSource");
                        }
                        catch (Exception ex)
                        {
                            TPLogger.Error(ex);
                        }});
                }
                return _editLinkSource;
            }
        }

        private ICommand _restoreBrokenLink;

        public ICommand RestoreBrokenLink
        {
            get
            {
                if (_restoreBrokenLink == null)
                {
                    _restoreBrokenLink = new RelayCommand(delegate(object o)
                    {
                        try
                        {
                            // An empty FullItemText makes Substring(0, 1) throw; the catch logs it
                            // and the cell is left unchanged.
                            var fullText = _linkPart.FullItemText;

                            // get to = sign for formula and all the operations
                            string formulaPartName;
                            // Text without a leading '=' is replaced whole by '=' followed by the
                            // stored value.
                            if (fullText.Substring(0, 1).Equals("="))
                            {

                                int x;
                                // Splits the text after '=' at each operator into parts keyed from
                                // 1. For example, =A1+B2*C3 yields 1:A1, 2:B2 and 3:C3. The loop
                                // starts at index 1 so the leading '=' is never treated as an
                                // operator.
                                var formulaParts = new System.Collections.Generic.Dictionary<int, string>();
                                var ctr = 1;
                                var currentPartStart = 1;
                                for (x = 1; x < fullText.Length; x++)
                                {
                                    if (!IsFormulaOperator(fullText.Substring(x, 1))) continue;
                                    formulaParts.Add(ctr, fullText.Substring(currentPartStart, x - currentPartStart));
                                    ctr++;
                                    currentPartStart = x + 1;
                                }
                                // After the loop x equals fullText.Length, so this last part runs
                                // to the end of the text. It is empty when the formula ends with
                                // an operator.
                                formulaParts.Add(ctr, fullText.Substring(currentPartStart, x - currentPartStart));

                                // using part index if its a resolvable itemtext then its visible in FullItemText
                                if (_linkPart.PartIndex > formulaParts.Count)
                                {
                                    // concat part to formula
                                    formulaPartName = fullText + "+" + _linkPart.PieceValue;
                                }
                                else
                                {
                                    // find part name and replace with value
                                    var partStart = 1;
                                    // partStart skips the '=' plus each earlier part and its
                                    // one-character operator. For =A1+B2*C3 with PartIndex 2,
                                    // partStart is 1 + 2 + 1 = 4, so the result is =A1+, then the
                                    // value, then *C3. A PartIndex below 1 finds no key in
                                    // formulaParts and throws into the catch.
                                    for (var p = 1; p < _linkPart.PartIndex; p++)
                                        partStart += formulaParts[p].Length + 1;
                                    formulaPartName = fullText.Substring(0, partStart) + _linkPart.PieceValue +
                                        fullText.Substring(partStart + formulaParts[_linkPart.PartIndex].Length);
                                }
                            }
                            else
                            {
                                // form actual formula
                                formulaPartName = "=" + _linkPart.PieceValue;
                            }

                            UndoConnector.BeginUndo("Restore broken link");
                            Globals.ExcelApplication.SetActiveCellContents(formulaPartName);
                            UndoConnector.EndUndo();
                            
                            TPLogger.LogSidebarEvent("RalroMexExcel.RestoreBrokenLink");
                        }
                        catch (Exception ex)
                        {
                            TPLogger.Error(ex);
                        }
                    });
                }
                return _restoreBrokenLink;
            }
        }

        private ICommand _editContext;
        public ICommand EditContext
        {
            get
            {
                // The command is created once and reused. Its action only switches the view into
                // context edit mode, which a SrcContext commit or a focus loss later ends.
                _editContext = _editContext ?? (new RelayCommand(action => {
                    IsInContextEditMode = true;
                }));

                return _editContext;
            }
        }

        #endregion
        protected override void OnDispose()
        {
            base.Dispose();
            base.OnDispose();
        }
    }
}
