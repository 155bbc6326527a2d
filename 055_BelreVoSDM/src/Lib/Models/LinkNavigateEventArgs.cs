using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using EvtaTra.Utilities;
using BelreVo.SDM.BeldeRix;
using BelreVo.SDM.Lib.Utilities;
using SDMUtilities.Models;
using DMUtilities;

// ReSharper disable once CheckNamespace

namespace BelreVo.SDM.Lib.Models
{
    /// <summary>
    /// Event args for the Navigate event
    /// </summary>
    public class LinkNavigateEventArgs : EventArgs
    {

        /// <summary>
        /// The original parameters
        /// </summary>
        private readonly IList<string> _originalParameters;

        #region Arg parsing
        // Parameter constants
        private const string LinkTypeArgPrefix = "/linkType:";
        private const string OnlinePreLoadingPrefix = "/preload:";
        private const string UrlArgPrefix = "/url:";
        private const string SourceArgPrefix = "/source:";
        private const string TargetControlArgPrefix = "/targetControl:";
        private const string DestinationArgPrefix = "/destination:";
        private const string DefaultModeArgPrefix = "/defaultMode:";
        private const string SuppressErrorArgPrefix = "/suppressError:";
        private const string DocNameArgPrefix = "/fdsdocname:";
        /// <summary>
        /// This marker carries the doc name inside the URL. LinkUrl checks for it so the name is
        /// never appended twice.
        /// </summary>
        internal const string DocNameSegmentHeader = "&fdsdocname=";
        private const string OnlinePdfArgPrefix = "/onlinepdf:";
        private const string ShowSidebarArgPrefix = "/showsidebar:";
        private const string CallingAppIdArgPrefix = "/callingAppId:";

        /// <summary>
        /// Page, scroll and zoom default to 0, and HasPageScrollZoomArgs treats 0 as not supplied.
        /// </summary>
        private const string PagePdfArgPrefix = "/page:";
        private const string ScrollPdfArgPrefix = "/scroll:";
        private const string ZoomPdfArgPrefix = "/zoom:";

        /// <summary>
        /// The navigate
        /// </summary>
        private Destination _navigate = Destination.Url;

        /// <summary>
        /// The type of link to display
        /// </summary>
        public enum Destination
        {
            /// <summary>
            /// The source director
            /// </summary>
            Homepage,
            /// <summary>
            /// Navigate to given URL
            /// </summary>
            Url,
            /// <summary>
            /// Navigate to URL given in Link tag
            /// </summary>
            Link
        }

        /// <summary>
        /// Gets the type of the navigate.
        /// </summary>
        /// <value>The type of the navigate.</value>
        public Destination Navigate
        {
            get
            {
                // An empty URL always reports Homepage, whatever /destination asked for.
                return string.IsNullOrEmpty(_urlValue) ? Destination.Homepage : _navigate;
            }
            private set { _navigate = value;}
        }

        /// <summary>
        /// The raw URL string passed by the browser /url parameter
        /// </summary>
        private string _urlValue = string.Empty;

        /// <summary>
        /// When Navigate type is Url or Link, this contains a relevant URL
        /// </summary>
        /// <value>The link URL.</value>
        public virtual string LinkUrl
        {
            get
            {
                if (string.IsNullOrEmpty(_urlValue))
                {
                    return string.Empty;
                }
                // The doc name is appended only for Url destinations, and only when the URL lacks
                // the marker. For example, "a?x=1" with FdsDocName "D" gives "a?x=1&fdsdocname=D".
                if (!string.IsNullOrEmpty(FdsDocName) 
                    && _navigate == Destination.Url
                    && !_urlValue.Contains(DocNameSegmentHeader))
                {
                    return _urlValue + DocNameSegmentHeader + FdsDocName;
                }
                return _urlValue;
            }
        }

        /// <summary>
        /// Gets the type of the source.
        /// </summary>
        /// <value>The type of the source.</value>
        public SdmSourceApp LinkSource { get; private set; }

        /// <summary>
        /// Gets the type of the navigation source.
        /// </summary>
        /// <value>The type of the navigation source.</value>
        public NavigationSourceType NavigationSource { get; private set; }

        /// <summary>
        /// Gets the navigation target control.
        /// </summary>
        /// <value>The navigation target control.</value>
        public TargetControlType NavigationTargetControl { get; private set; }


        /// <summary>
        /// Gets the feeds  doc name.
        /// </summary>
        /// <value>The feeds  doc name.</value>
        public string FdsDocName { get; private set;}

        /// <summary>
        /// Gets a value indicating whether to suppress open file error message boxes, and return to Sfn client or excel to the original state.
        /// </summary>
        /// <value>
        /// <c>true</c> if [suppress error messages]; otherwise, <c>false</c>.
        /// </value>
        public bool SuppressErrorMessages { get; private set; }

        /// <summary>
        /// Gets a value indicating whether the doc should preload online content silently.
        /// </summary>
        /// <value><c>true</c> if this instance is document preload; otherwise, <c>false</c>.</value>
        public bool IsPreload { get; internal set; }

        /// <summary>
        /// Gets the default navigation mode.
        /// </summary>
        /// <value>The default navigation mode.</value>
        public NavigationMode DefaultNavigationMode { get; private set; }

        /// <summary>
        /// If online pdf is on SDM should get and process the http pdf file
        /// </summary>
        public bool IsOnlinePdf { get; private set; }

        /// <summary>
        /// Should the source sidebar be shown or not
        /// </summary>
        public bool ShowSidebar { get; private set; }

        /// <summary>
        /// Sets and gets _Handled
        /// </summary>
        public bool Handled { get; set; }

        /// <summary>
        /// Is True when all required naviation args are not empty and default nav mode is valid
        /// </summary>
        public bool Valid { get; private set; }

        /// <summary>
        /// Gets the PDF page specified in the args
        /// </summary>
        public int PdfPage { get; private set; }

        /// <summary>
        /// gets the PDFscroll X value
        /// </summary>
        public int PdfScrollX { get; private set; }

        /// <summary>
        /// Gets the PDF scroll Y value
        /// </summary>
        public int PdfScrollY { get; private set; }

        /// <summary>
        /// Gets the PDF zoom levele.  100 = 100%
        /// </summary>
        public int PdfZoomLevel { get; private set; }

        /// <summary>
        /// Contains a full url actually but call it page as it's only related to updateing a PDF page.
        /// </summary>
        public bool HasPageScrollZoomArgs => PdfPage != 0 || PdfScrollX != 0 || PdfScrollY != 0 || PdfZoomLevel != 0;

        #endregion

        /// <summary>
        /// Stays "UnknownApp" unless a /callingAppId: argument with a non-blank value is given.
        /// </summary>
        public string CallingAppId = "UnknownApp";

        /// <summary>
        /// Initializes a new instance of the <see cref="LinkNavigateEventArgs"/> class.
        /// </summary>
        /// <param name="parameterString">The parameter string.</param>
        public LinkNavigateEventArgs(string parameterString)
        {
            // Arguments are separated by '|'. Split keeps empty pieces, and Initialize skips them.
            var args = parameterString.Split('|');
            _originalParameters = args;
            Initialize(args);
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="LinkNavigateEventArgs"/> class.
        /// </summary>
        /// <param name="url">The URL.</param>
        /// <param name="parameters">The parameters.</param>
        public LinkNavigateEventArgs(string url, string parameters)
        {
            // The first element is matched against the prefixes like any other argument. It is
            // only read as the URL if it starts with /url:.
            var args = new List<string> {url};
            if (!string.IsNullOrEmpty(parameters))
            {
                args.AddRange(parameters.Split('|'));
            }
            _originalParameters = args;
            Initialize(args);
        }
        
        /// <summary>
        /// Initializes a new instance of the <see cref="LinkNavigateEventArgs"/> class.
        /// </summary>
        /// <param name="url">The URL.</param>
        /// <param name="targetControl">The target control.</param>
        public LinkNavigateEventArgs(string url, TargetControlType targetControl)
        {
            // The target control is written as its integer value, so it parses back through the
            // same path as external arguments.
            var args = new[] { UrlArgPrefix + url, TargetControlArgPrefix + Convert.ToString((int)targetControl)};
            _originalParameters = args;
            Initialize(args);
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="LinkNavigateEventArgs"/> class.
        /// </summary>
        /// <param name="args">The parameter string.</param>
        public LinkNavigateEventArgs(IList<string> args)
        {
            _originalParameters = args;
            Initialize(_originalParameters);
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="LinkNavigateEventArgs"/> class.
        /// </summary>
        public LinkNavigateEventArgs()
        {
            // Null arguments leave every default in place, with Valid false.
            Initialize(null);
        }

        private void Initialize(IEnumerable<string> args)
        {
            // Defaults are reset before parsing, so any argument not supplied keeps these values.
            // IsPreload, CallingAppId and the page, scroll and zoom values are not reset here.
            LinkSource = SdmSourceApp.Unknown;
            NavigationSource = NavigationSourceType.UnKnown;
            NavigationTargetControl = TargetControlType.SameTab;
            _navigate = Destination.Url;
            _urlValue = string.Empty;
            FdsDocName = string.Empty;
            SuppressErrorMessages = false;
            DefaultNavigationMode = NavigationMode.Automatic;
            Valid = false;
            IsOnlinePdf = false;
            ShowSidebar = true;

            try
            {
                if (args == null)
                {
                    Logger.LogDebug("LinkNavigateArg string is null.");
                    Valid = false;
                    return;
                }
                foreach (string arg in args)
                {
                    if (!string.IsNullOrEmpty(arg))
                    {
                        // Each argument is tested against every prefix independently, and a later
                        // duplicate overwrites an earlier one. Replace removes every occurrence of
                        // the prefix text, not only the leading one.
                        if (arg.StartsWith(UrlArgPrefix))
                        {
                            TryParseUrl(arg.Replace(UrlArgPrefix, ""));

                            // Valid is set whenever a /url: argument appears, even if its value is
                            // empty or fails to decode.
                            Valid = true;
                        }

                        if (arg.StartsWith(LinkTypeArgPrefix))
                        {
                            int t;
                            // A number that does not parse, or is not defined in the enum, falls
                            // back to a default instead of throwing. The enum arguments below
                            // follow the same pattern.
                            LinkSource = (SdmSourceApp)((int.TryParse(arg.Replace(LinkTypeArgPrefix, ""), out t) && Enum.IsDefined(typeof(SdmSourceApp), t))
                                            ? t : (int)SdmSourceApp.Unknown);
                        }

                        if (arg.StartsWith(SourceArgPrefix))
                        {
                            int s;
                            NavigationSource = (NavigationSourceType)(int.TryParse(arg.Replace(SourceArgPrefix, ""), out s) && Enum.IsDefined(typeof(NavigationSourceType), s) ? s : (int)NavigationSourceType.UnKnown);
                        }

                        if (arg.StartsWith(TargetControlArgPrefix))
                        {
                            int c;
                            NavigationTargetControl = (TargetControlType)(int.TryParse(arg.Replace(TargetControlArgPrefix, ""), out c) && Enum.IsDefined(typeof(TargetControlType), c) ? c : (int)TargetControlType.SameTab);
                        }

                        if (arg.StartsWith(DestinationArgPrefix))
                        {
                            int d;
                            // An invalid destination falls back to Homepage, unlike the Url
                            // default set before parsing.
                            Navigate = (Destination)(int.TryParse(arg.Replace(DestinationArgPrefix, ""), out d) && Enum.IsDefined(typeof(Destination), d) ? d : (int)Destination.Homepage);
                        }

                        if (arg.StartsWith(DefaultModeArgPrefix))
                        {
                            int nm;
                            DefaultNavigationMode = (NavigationMode)(int.TryParse(arg.Replace(DefaultModeArgPrefix, ""), out nm) && Enum.IsDefined(typeof(NavigationMode), nm) ? nm : (int)NavigationMode.Automatic);
                        }

                        if (arg.StartsWith(SuppressErrorArgPrefix))
                        {
                            int errorSuppress;
                            // Any non-zero integer means true. A value that does not parse means
                            // false.
                            SuppressErrorMessages = int.TryParse(arg.Replace(SuppressErrorArgPrefix, ""), out errorSuppress) &&
                                                    errorSuppress != 0;
                        }

                        if (arg.StartsWith(DocNameArgPrefix))
                        {
                            FdsDocName = arg.Replace(DocNameArgPrefix, "");
                        }

                        if (arg.StartsWith(OnlinePreLoadingPrefix))
                        {
                            int preLoadFlag;
                            IsPreload = int.TryParse(arg.Replace(OnlinePreLoadingPrefix, ""), out preLoadFlag) && preLoadFlag != 0;
                        }

                        if (arg.StartsWith(OnlinePdfArgPrefix))
                        {
                            int onlinePdfFlag;
                            IsOnlinePdf = int.TryParse(arg.Replace(OnlinePdfArgPrefix, ""), out onlinePdfFlag) && onlinePdfFlag != 0;
                        }

                        if (arg.StartsWith(ShowSidebarArgPrefix))
                        {
                            int showSidebarFlag;
                            // ShowSidebar keeps its default of true when the value does not parse.
                            if (int.TryParse(arg.Replace(ShowSidebarArgPrefix, ""), out showSidebarFlag))
                            {
                                ShowSidebar = showSidebarFlag != 0;
                            }
                        }

                        if (arg.StartsWith(CallingAppIdArgPrefix))
                        {
                            var callingAppId = arg.Replace(CallingAppIdArgPrefix, "");
                            if (!String.IsNullOrWhiteSpace(callingAppId))
                            {
                               CallingAppId = callingAppId;
                            }
                        }

                        if (arg.StartsWith(PagePdfArgPrefix))
                        {

                            int page;
                            if (int.TryParse(arg.Replace(PagePdfArgPrefix, ""), out page))
                            {
                                PdfPage = page;
                                // Only positive pages are shifted, so /page:5 becomes 4. Values of
                                // 0 or below are kept as given.
                                if (PdfPage > 0)
                                    PdfPage--; // browser land will be 1 indexed. Switch it to 0 index for pdf control.
                            }
                            else
                            {
                                Logger.LogError("Failed to parse PdfPage parameter");
                            }
                        }

                        if (arg.StartsWith(ScrollPdfArgPrefix))
                        {
                            string tempArgument = arg.Replace(ScrollPdfArgPrefix, "");
                            // Expects "first,second". Without a comma, both scroll values stay 0.
                            // The first part goes to PdfScrollX and the second to PdfScrollY, and
                            // any further parts are ignored.
                            if (tempArgument.Contains(","))
                            {
                                int y;
                                if (int.TryParse(tempArgument.Split(',')[0], out y))
                                {
                                    PdfScrollX = y;
                                }
                                else
                                {
                                    Logger.LogError("Failed to parse PdfScrollX parameter");
                                }

                                int x;
                                if (int.TryParse(tempArgument.Split(',')[1], out x))
                                {
                                    PdfScrollY = x;
                                }
                                else
                                {
                                    Logger.LogError("Failed to parse PdfScrollY parameter");
                                }
                               
                            }
                        }

                        if (arg.StartsWith(ZoomPdfArgPrefix))
                        {
                            int zoom;
                            if (int.TryParse(arg.Replace(ZoomPdfArgPrefix, ""), out zoom))
                            {
                                PdfZoomLevel = zoom;
                            }
                            else
                            {
                                Logger.LogError("Failed to parse PdfZoomLevel parameter");
                            }
                        }
                    }
                }
            }
            catch(Exception ex)
            {
                // An exception marks the arguments invalid, but values parsed before it keep their
                // settings.
                Logger.LogError(ex.Message , ex);
                Valid = false;
            }
        }

        /// <summary>
        /// Gets the link source from the link.
        /// </summary>
        /// <returns>SourceWrapper.</returns>
        public SourceWrapper GetSource()
        {
            return GetSourceFromLinkArg(this);
        }

        /// <summary>
        /// Gets the link library from Link arg.
        /// </summary>
        /// <param name="args">The arguments.</param>
        /// <returns>SourceWrapper.</returns>
        public static SourceWrapper GetSourceFromLinkArg(LinkNavigateEventArgs args)
        {
            try
            {
                // Only Link destinations are read as a source here. Every other destination
                // returns null.
                if (args.Navigate != Destination.Link)
                {
                    Logger.LogError("Wrong type of navigate event args: " + args.Navigate);
                    return null;
                }
                // LinkUrl is handed to the link library as XML. One lazily created wrapper is
                // shared by all calls.
                var link = _lazyLinkLib.Value.NewSourceFromXML(args.LinkUrl, "", false);
                // A missing DocDefn only produces a warning, and the link is still returned.
                if (link.DocDefn == null)
                {
                    Logger.LogWarning("No doc defn was detected in the source. This source is probably invalid.");
                }
                return link;
            }
            catch (Exception ex)
            {
                Logger.LogError("Failed to get link source from link argument" , ex);
            }
            return null;
        }

        /// <summary>
        /// Sets the Url value from input url. Base64 check on string is performed. Never sets to NULL. Even if invalid. 
        /// </summary>
        /// <param name="urlString">The URL string.</param>
        private void TryParseUrl(string urlString)
        {
            if (string.IsNullOrEmpty(urlString))
            {
                _urlValue = string.Empty;
                return;
            }
            // Only text that matches the base64 format is decoded, and it is read as UTF-16.
            // Anything else is kept as is. A plain URL whose length is a multiple of 4 and uses
            // only base64 characters will also be decoded.
            if (FitsBase64StringFormat(urlString))
            {
                try
                {
                   var urlArray = Convert.FromBase64String(urlString);
                    _urlValue = Encoding.Unicode.GetString(urlArray);
                    Logger.LogDebug("NavigationArg Url section: " + _urlValue);
                }
                
                catch (Exception ex)
                { 
                    // On failure, _urlValue keeps its previous value, which is empty after
                    // Initialize.
                    Logger.LogDebug("Failed to parse NavigationArg Url section" , ex);
                }
            }
            else
            {
                _urlValue = urlString;
            }            
        }


        #region Base64String functions

        private static Regex _base64Regex;

        private static Regex Base64Regex
        {
            get
            {
                // The regex is built on first use. Concurrent first calls may each build one, and
                // either instance behaves the same.
                return _base64Regex
                       ?? (_base64Regex = new Regex(@"^(?:[A-Za-z0-9+/]{4})*(?:[A-Za-z0-9+/]{2}[AEIMQUYcgkosw048]=|[A-Za-z0-9+/][AQgw]==)?$"));
            }
        }

        private static bool FitsBase64StringFormat(string source)
        {
            // The cheap length check runs before the regex. The regex requires exact padding, so
            // "QQ" fails while "QQ==" passes.
            return source.Length % 4 == 0 && Base64Regex.IsMatch(source);
        }
        #endregion


        /// <summary>
        /// Outputs the navigate event to the original string
        /// </summary>
        /// <returns>A string containing the original parameter string implementation</returns>
        public string ToOriginalString()
        {
            // Each argument is followed by one space. For example, ["/url:a", "/page:2"] gives
            // "/url:a /page:2 ".
            return _originalParameters.Aggregate("", (current, arg) => current + arg + " ");
        }
        /// <summary>
        /// Gets a value indicating whether this instance has empty args (typically the first url, plus be default).
        /// </summary>
        /// <value><c>true</c> if this instance is empty args; otherwise, <c>false</c>.</value>
        public bool IsEmptyArgs => _originalParameters.Count == 0 || (_originalParameters.Count == 1 && _originalParameters[0].Equals(UrlArgPrefix));

        /// <summary>
        /// Send Link Navigation args to previous instance of SDM instances
        /// </summary>
        public void ForwardArgsToNamedPipe()
        {
            // Sends the space-joined form, not the '|' separated form.
            ProcessThreadingHelper.SendToNamedPipe(ToOriginalString(), SdmPipeServer.PipeName);
        }

        #region Private

        /// <summary>
        /// Lazy creates one wrapper on the first call to GetSourceFromLinkArg, and all later calls
        /// reuse it.
        /// </summary>
        private static readonly Lazy<LinkLibWrapper> _lazyLinkLib = new Lazy<LinkLibWrapper>(() => new LinkLibWrapper());

        #endregion
    }
}
