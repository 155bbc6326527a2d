/*
 * Adapts a COM browser-helper object of type iDMBHO for managed callers. The constructor creates
 * one instance, keeps it in _bho and subscribes to its six notification events; almost every
 * property and method then forwards directly to that instance. Methods that take a SourceWrapper
 * or DMTableWrapper unwrap it to the underlying iSource or iDMTable before calling through, and
 * get_LinkSourceToSend wraps the returned iSource the other way. Events from the wrapped object
 * pass through protected handlers that re-raise them as this class's public events. Dispose
 * detaches those handlers and drops the wrapped object, so no member should be used afterwards.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using DMInterfaces;
using FenraLio;
using SDMUtilities.Models;
using SHDocVw;

namespace BelreVo.SDM.BeldeRix
{
    /// <summary>
    ///     Wraps iDMBHO object for COM interop for:
    ///     SDM.DM4Mac:  RalroMexExcelAddin175.IBrowser.DMXlink_BHO
    /// </summary>
    public class DMBHO : IDisposable
    {
        /// <summary>
        /// The single wrapped COM object, set once in the constructor and set to null by Dispose;
        /// after Dispose every forwarding member would throw NullReferenceException.
        /// </summary>
        private iDMBHO _bho;

        public DMBHO()
        {
            _bho = new iDMBHO();
            // Each of these six subscriptions has a matching unsubscription in Dispose. Adding an
            // event means updating both places, or its handler stays attached after Dispose.
            _bho.OnTableSearchStrChange += BhoOnTableSearchStrChange;
            _bho.OnParagraphSearchStrChange += BhoOnParagraphSearchStrChange;
            _bho.SelectedTextChange += BhoSelectedTextChange;
            _bho.StatusTextChange += BhoStatusTextChange;
            _bho.NeedsToShowInfo += BhoNeedsToShowInfo;
            _bho.NavigationModeChange += BhoNavigationModeChange;
        }

        /// <summary>
        /// Exposes the window handle as an int. The getter casts the wrapped handle to int and
        /// passes it through IntPtr back to an int, and the setter widens the int into an IntPtr.
        /// </summary>
        public int ActiveHwnd
        {
            get => new IntPtr((int)_bho.ActiveHwnd).ToInt32();
            set => _bho.ActiveHwnd = new IntPtr(value);
        }

        public bool AttemptNumeric => _bho.AttemptNumeric;

        public bool CanNavigateLinks => _bho.CanNavigateLinks;

        public bool CanNavigateNext
        {
            get => _bho.CanNavigateNext;

            set => _bho.CanNavigateNext = value;
        }

        public bool CanNavigatePrev
        {
            get => _bho.CanNavigatePrev;
            set => _bho.CanNavigatePrev = value;
        }

        public bool ExportNegative => _bho.ExportNegative;

        public string FdsDocName
        {
            get => _bho.FdsDocName;
            set => _bho.FdsDocName = value;
        }

        public string FdsDocUrl
        {
            get => _bho.FdsDocUrl;
            set => _bho.FdsDocUrl = value;
        }

        public string FdsSerial
        {
            get => _bho.FdsSerial;
            set => _bho.FdsSerial = value;
        }

        public string SyvarelUrl
        {
            get => _bho.SyvarelUrl;
            set => _bho.SyvarelUrl = value;
        }

        public string FdsUsername
        {
            get => _bho.FdsUsername;
            set => _bho.FdsUsername = value;
        }

        public string HomepageUrl => _bho.HomepageUrl;

        public bool IEEventsOn
        {
            get => _bho.IEEventsOn;
            set => _bho.IEEventsOn = value;
        }

        public bool LinkTableText => _bho.LinkTableText;

        public int NavigationMode
        {
            get => _bho.NavigationMode;
            set => _bho.NavigationMode = value;
        }

        public string ParagraphSearches
        {
            get => _bho.ParagraphSearches;
            set => _bho.ParagraphSearches = value;
        }

        public int ParentWindowHwnd => _bho.ParentWindowHwnd;

        /// <summary>
        /// Converts between SdmSourceApp and the library's dmSourceApp with a plain enum cast, so
        /// the two enums are matched by underlying numeric value, not by name.
        /// </summary>
        public SdmSourceApp SourceApp
        {
            get => (SdmSourceApp)_bho.SourceApp;
            set => _bho.SourceApp = (DMLinkLibB.iLinkLibConst.dmSourceApp)value;
        }

        public ISrcDocMgrLinkNavigator SrcDocMgrLinkNavigator
        {
            get => _bho.SrcDocMgrLinkNavigator;
            set => _bho.SrcDocMgrLinkNavigator = value;
        }

        public string TableSearches
        {
            get => _bho.TableSearches;
            set => _bho.TableSearches = value;
        }

        public void ActivateExcelApp()
        {
            _bho.ActivateExcelApp();
        }

        public IEnumerable ActiveParagraphSearchStrings()
        {
            return _bho.ActiveParagraphSearchStrings();
        }

        public IEnumerable ActiveTableSearchStrings()
        {
            return _bho.ActiveTableSearchStrings();
        }

        public bool CanSendToExcel()
        {
            return _bho.CanSendToExcel();
        }

        public void ClearSearch()
        {
            _bho.ClearSearch();
        }

        public bool Navigate(int param, bool isCtrl)
        {
            return _bho.Navigate(param, isCtrl);
        }

        public string ActiveElementTagName()
        {
            return _bho.ActiveElementTagName();
        }

        public void EnterFreeSelectCellMode()
        {
            _bho.EnterFreeSelectCellMode();
        }

        public void EnterNoneMode()
        {
            _bho.EnterNoneMode();
        }

        public bool EnterRowModeFromSelectedCell() => _bho.EnterRowModeFromSelectedCell();

        public bool EnterColumnModeFromSelectedCell() => _bho.EnterColumnModeFromSelectedCell();

        public bool EscPress()
        {
            return _bho.Esc_Press();
        }

        public void Init(IWebBrowser2 webBrowser2, int hwnd)
        {
            _bho.Init(webBrowser2, hwnd);
        }

        public string NativeSelectedText()
        {
            return _bho.NativeSelectedText();
        }

        public void NavigateNextParagrah(bool searchKeyWords)
        {
            _bho.NavigateNextParagrah(searchKeyWords);
        }

        public void NavigateNextTable(bool searchKeyWords)
        {
            _bho.NavigateNextTable(searchKeyWords);
        }

        public void NavigatePrevParagraph(bool searchKeyWords)
        {
            _bho.NavigatePrevParagraph(searchKeyWords);
        }

        public void NavigatePrevTable(bool searchKeyWords)
        {
            _bho.NavigatePrevTable(searchKeyWords);
        }

        public bool OKToSendSource()
        {
            return _bho.OKToSendSource();
        }

        public bool OnRightPage(string sourceInfo, bool topURLMatchGoodEnough)
        {
            return _bho.OnRightPage(sourceInfo, topURLMatchGoodEnough);
        }

        public int SearchNextTerm()
        {
            return _bho.SearchNextTerm();
        }

        public int SearchPreviousTerm()
        {
            return _bho.SearchPreviousTerm();
        }

        /// <summary>
        /// </summary>
        /// <param name="term"></param>
        /// <param name="wholeWordonly">if true, will not match "CHG" in "CHGCHG"</param>
        /// <param name="matchCase">if true, will match "Chg" with "CHG"</param>
        /// <returns></returns>
        public int SearchTerms(string term, bool wholeWordonly, bool matchCase)
        {
            return _bho.SearchTerms(term, wholeWordonly, matchCase);
        }

        public string SelectedText()
        {
            return _bho.SelectedText();
        }

        /// <summary>
        /// Forwards with the arguments reordered: the wrapped SendSource takes the culture resolver
        /// first, then the operator, allTheWay and isContext.
        /// </summary>
        public bool SendSource(string newOperator, bool allTheWay, bool isContext, ICultureResolver cultureResolver)
        {
            //Will only be called when clicked on Fetch from InputBox/OutputBox
            return _bho.SendSource(cultureResolver, newOperator, allTheWay, isContext);
        }

        public bool SendSourceToDestApp(
            SourceWrapper sourceObj,
            object styleObj,
            bool isInTableMode,
            string newOperator,
            ref int hwnd,
            DMTableWrapper tableObj,
            bool isContext,
            bool doNotPromptActiveWindow,
            bool forceReplacePreOccupiedCells)
        {
            // Returns false without calling the wrapped object when either wrapper is null;
            // otherwise it passes the unwrapped iSource and iDMTable and the other arguments
            // unchanged. hwnd is passed by ref straight through, so the caller sees whatever value
            // the wrapped call leaves in it.
            SourceWrapper source = sourceObj;
            if (source == null)
                return false;
            DMTableWrapper table = tableObj;
            if (table == null)
                return false;
            return _bho.SendSourceToDestApp(
                source.LinkSource,
                styleObj,
                isInTableMode,
                newOperator,
                ref hwnd,
                table.DMTable,
                isContext,
                doNotPromptActiveWindow,
                forceReplacePreOccupiedCells);
        }

        public bool SendXlinkSource(
            SourceWrapper sourceObj,
            object styleObj,
            string newOperator,
            bool allTheWay,
            bool isContext,
            int navigationMode,
            int nextHWnd,
            bool doNotPromptActiveWindow,
            bool forceReplacePreOccupiedCells)
        {
            SourceWrapper source = sourceObj;
            // The && short-circuits, so a null source returns false and the wrapped
            // SendXlinkSource is not called.
            return source != null && _bho.SendXlinkSource(source.LinkSource, styleObj, newOperator, allTheWay, isContext, navigationMode, nextHWnd, doNotPromptActiveWindow, forceReplacePreOccupiedCells);
        }

        public object CreateLinkStyle(string valueStr, bool isContext, bool tryToStyleAsDate, bool startWithValidCurrencyValue, object endWithPercentageMark)
        {
            return _bho.CreateLinkStyle(valueStr, isContext, tryToStyleAsDate, startWithValidCurrencyValue, endWithPercentageMark);
        }

        public bool ToggleParagraphMode()
        {
            return _bho.ToggleParagraphMode();
        }

        public bool ToggleTableMode()
        {
            return _bho.ToggleTableMode();
        }

        public void ToggleXlinkOnOff()
        {
            _bho.ToggleXlinkOnOff();
        }

        public short ViewSource(string sourceInfo)
        {
            // The wrapped result is narrowed to short by an explicit cast.
            return (short)_bho.ViewSource(sourceInfo);
        }

        public SourceWrapper get_LinkSourceToSend(bool isContext, ICultureResolver cultureResolver)
        {
            // The object initializer first runs SourceWrapper's parameterless constructor, which
            // creates its own new iSource through a fresh LinkLibWrapper, and then replaces
            // LinkSource with the iSource returned here. The culture resolver and isContext go to
            // the wrapped call in swapped order.
            return new SourceWrapper { LinkSource = _bho.get_LinkSourceToSend(cultureResolver, isContext) };
        }

        public List<System.Globalization.CultureInfo> GuessCultureUnderTableMode()
        {
            return _bho.GuessCultureUnderTableMode();
        }

        public List<System.Globalization.CultureInfo> GuessCultureUnderCellMode()
        {
            return _bho.GuessCultureUnderCellMode();
        }

        /// <summary>
        /// Read from the wrapped object on every access. The members below call this getter again
        /// each time rather than caching the page, and they get null when no page is active.
        /// </summary>
        public cDMHTMLPage ActiveDMHTMLPage => _bho.ActiveDMHTMLPage;

        //Returns whether a DMTextRange is currently selected on the active page
        public bool IsAnyTextRangeSelected => ActiveDMHTMLPage != null && ActiveDMHTMLPage.SelectedDMTR != null;

        /// <summary>
        /// Gives 0 both when no page is active and when the active page has no matches.
        /// </summary>
        public int NumberOfSearchMatches => ActiveDMHTMLPage?.NumberOfSearchMatches ?? 0;

        /// <summary>
        /// Gives 0 when no page is active, the same value a page can report for its own index.
        /// </summary>
        public int CurrentSearchResultIndex => ActiveDMHTMLPage?.CurrentSearchResultIndex ?? 0;

        /// <summary>
        /// Each Notify method does nothing when no page is active and otherwise forwards to the
        /// active page; shouldSend defaults to true and is passed on as is.
        /// </summary>
        public void NotifyDocumentDoubleClick(bool shouldSend = true)
        {
            if (ActiveDMHTMLPage != null)
            {
                ActiveDMHTMLPage.NotifyDocumentDoubleClick(shouldSend);
            }
        }

        public void NotifyDocumentClick()
        {
            if (ActiveDMHTMLPage != null)
            {
                ActiveDMHTMLPage.NotifyDocumentClick();
            }
        }

        public void NotifyDocumentMouseMove()
        {
            if (ActiveDMHTMLPage != null)
            {
                ActiveDMHTMLPage.NotifyDocumentMouseMove();
        }
        }

        public void Dispose()
        {
            // Only detaches the handlers and drops the reference; no COM release call is made
            // here. The public events keep their subscribers, but nothing raises them once the
            // wrapped object is detached.
            _bho.OnTableSearchStrChange -= BhoOnTableSearchStrChange;
            _bho.OnParagraphSearchStrChange -= BhoOnParagraphSearchStrChange;
            _bho.SelectedTextChange -= BhoSelectedTextChange;
            _bho.StatusTextChange -= BhoStatusTextChange;
            _bho.NeedsToShowInfo -= BhoNeedsToShowInfo;
            _bho.NavigationModeChange -= BhoNavigationModeChange;

            _bho = null;
        }

        /// <summary>
        /// Raised when the iDMBHO.NavigationModeChange wrapped event invokes when notifies navigation mode changed
        /// </summary>
        public event NavigationModeChangeEventHandler NavigationModeChange;

        public event TextChangeEventHandler OnTableSearchStrChange;

        public event TextChangeEventHandler OnParagraphSearchStrChange;

        public event TextChangeEventHandler SelectedTextChange;

        public event TextChangeEventHandler StatusTextChange;

        public event TextChangeEventHandler NeedsToShowInfo;

        /// <summary>
        /// Signature shared by the five text events; each passes along the string the wrapped
        /// object supplied.
        /// </summary>
        public delegate void TextChangeEventHandler(string text);

        public delegate void NavigationModeChangeEventHandler(int mode);

        /// <summary>
        /// Each protected handler below re-raises one wrapped event with the same argument. The
        /// null-conditional Invoke makes it a no-op when this wrapper has no subscribers.
        /// </summary>
        protected void BhoNavigationModeChange(int navigationMode)
        {
            NavigationModeChange?.Invoke(navigationMode);
        }

        protected void BhoNeedsToShowInfo(string lStr)
        {
            NeedsToShowInfo?.Invoke(lStr);
        }

        protected void BhoStatusTextChange(string text)
        {
            StatusTextChange?.Invoke(text);
        }

        protected void BhoSelectedTextChange(string lStr)
        {
            SelectedTextChange?.Invoke(lStr);
        }

        protected void BhoOnParagraphSearchStrChange(string lStr)
        {
            OnParagraphSearchStrChange?.Invoke(lStr);
        }

        protected void BhoOnTableSearchStrChange(string lStr)
        {
            OnTableSearchStrChange?.Invoke(lStr);
        }
    }
}
