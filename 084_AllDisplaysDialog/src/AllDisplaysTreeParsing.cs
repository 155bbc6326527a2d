/*
 * Builds and searches the tree of displays shown by the all-displays dialog.
 * ComponentUtil.LoadComponentTree fetches an XML insert menu from the data service, turns each
 * element into a ComponentMenu, Component, Custom, CustomOnline or ProfileList node where the user
 * has access, drops menus with no leaves and collapses single-child menus. ComponentTree then adds
 * a "Tabs" menu built from the application's tab state and flattens the whole tree into a list.
 * Searches run over that list and count hits upward through Parent links, and
 * ExpandCategoriesWithSearchHits uses those counts to open the matching menus. ComponentUtil.State
 * is static and shared, and the parse steps read it, so it must be set before any tree is loaded.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using System.Runtime.InteropServices;
using System.Windows.Threading;
using System.Windows.Media;
using System.ComponentModel;
using System.Threading;

using BelreVo.Utilities.Atlas;
using Newtonsoft.Json;
using System.Globalization;
using System.Xml;
using System.IO;
using BelreVo.Interop.BelreVoApp;
using Microsoft.Win32;
using BelreVo.Platform.Dialogs;


namespace AllDisplaysDialog
{
    /// <summary>
    /// Base type for every node in the tree. Menus hold children; all other node types are leaves
    /// that carry the parameters needed to open one display.
    /// </summary>
    public abstract class ComponentNode : IComparable, INotifyPropertyChanged
    {
        /// <summary>
        /// Search tokens for the node. Each subclass adds tokens from its own text, and
        /// ComponentMenu.Add appends the parent's tokens, so a leaf can also be found by the names
        /// of its enclosing menus.
        /// </summary>
        private List<String> _searchTokens = new List<string>();
        private String _shortcut = "";

        public abstract String DisplayText
        {
            get; set;
        }

        public ComponentMenu Parent { get; set; }
        public Int32 Depth { get; set; }
        /// <summary>
        /// Depth is measured from the tree root; AllDisplaysControl.BaseDepth is taken off to give
        /// the indent used for display.
        /// </summary>
        public Int32 DisplayDepth
        {
            get
            {
                return Depth - AllDisplaysControl.BaseDepth;
            }
        }

        public virtual Boolean CategoryExpanded { get { return false; } set { } }
        /// <summary>
        /// Hits is set only through Hit and ResetHits; a search raises it on each matching leaf and
        /// on all of that leaf's ancestors.
        /// </summary>
        public Int32 Hits { get; protected set; }

        public List<String> SearchTokens { get { return _searchTokens; } }

        public virtual Boolean IsCategory { get { return false; } }

        /// <summary>
        /// Leaves without an override report no shortcut. Component overrides this property with a
        /// real stored value.
        /// </summary>
        public virtual String Shortcut { get { return ""; } set { _shortcut = ""; } }

        public Boolean IsNewlyAdded { get; set; }

        public virtual Boolean IsPopup { get { return false; } set { } }

        /// <summary>
        /// Leaves return a new empty list on every read, so recursive walks stop at them, and
        /// anything added to the returned list is lost.
        /// </summary>
        public virtual List<ComponentNode> Children
        {
            get
            {
                return new List<ComponentNode>();
            }
            protected set
            {
                Logger.Error("cannot add child to a non-menu node");
            }
        }
        public virtual void Add(ComponentNode child)
        {
            Logger.Error("cannot add child to a non-menu node");
        }

        public String Caption { get; set; }
        public String Tooltip { get; set; }
        public String IconText { get; set; }

        public Color ForegroundColor { get; set; }
        public Color BackgroundColor { get; set; }

        /// <summary>
        /// The parameterless form leaves the text empty and uses white-on-blue colours; subclasses
        /// that call it set their text through their own properties.
        /// </summary>
        public ComponentNode()
        {
            Parent = null;
            Depth = 0;
            Hits = 0;
            IsNewlyAdded = false;
            Caption = "";
            Tooltip = "";
            IconText = "";
            ForegroundColor = Color.FromRgb(255, 255, 255);
            BackgroundColor = Color.FromRgb(0, 0, 204);
        }

        /// <summary>
        /// When no icon text is given, it is made from the caption with spaces removed, upper-cased
        /// and cut to four characters, so "Market Data" becomes "MARK" and "Fx" stays "FX".
        /// </summary>
        public ComponentNode(String caption, String tooltip, String iconText)
        {
            Parent = null;
            Depth = 0;
            Hits = 0;
            IsNewlyAdded = false;
            Caption = caption;
            Tooltip = tooltip;
            if (iconText != null && iconText.Length > 0)
            {
                IconText = iconText;
            }
            else
            {
                IconText = caption.Replace(" ", "").ToUpper();
                IconText = IconText.Substring(0, Math.Min(4, IconText.Length));
            }
            ForegroundColor = Color.FromRgb(255, 255, 255);
            BackgroundColor = Color.FromRgb(0, 0, 204);
        }

        /// <summary>
        /// Counts one hit on this node and then on each ancestor in turn. For a leaf two levels
        /// below the root, one call adds 1 to the leaf, 1 to its menu and 1 to the root, so a
        /// menu's count equals the number of matching leaves beneath it.
        /// </summary>
        public void Hit()
        {
            ++Hits;
            if (Parent != null)
            {
                Parent.Hit();
            }
        }

        public void ResetHits()
        {
            Hits = 0;
        }

        /// <summary>
        /// The base gives an empty parameter set; subclasses return the arguments used to open
        /// their display, and null means the user cancelled.
        /// </summary>
        public virtual Dictionary<String, String> GetLaunchParameters()
        {
            return new Dictionary<String, String>();
        }

        public virtual HashSet<String> GetExtraFiles()
        {
            return new HashSet<String>();
        }

        public virtual String ComponentID { get { return String.Empty; } }

        // sorting for Popups sheet list
        public int CompareTo(object other)
        {
            if (other == null)
            {
                return 1;
            }
            var node = other as ComponentNode;
            if (node != null)
            {
                return this.DisplayText.CompareTo(node.DisplayText);
            }
            else
            {
                throw new ArgumentException("Object is not a ComponentNode");
            }
        }

        /// <summary>
        /// Of the nodes shown here, only ComponentMenu raises this event, when CategoryExpanded
        /// changes.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;
        protected void RaisePropertyChanged(String propertyName)
        {
            if (PropertyChanged != null)
            {
                this.PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }
    }

    /// <summary>
    /// A leaf that opens one display by its ID, with an optional shortcut and a flag for opening as
    /// a popup.
    /// </summary>
    public class Component : ComponentNode
    {
        public String ID { get; set; }
        /// <summary>
        /// Unlike the base, the shortcut is stored here, so it can be searched and shown.
        /// </summary>
        public override String Shortcut { get; set; }
        public override Boolean IsPopup { get; set; }

        public Component(String id, String caption, String tooltip, String shortcut, Boolean isPopup)
        {
            this.ID = id;
            this.Shortcut = shortcut;
            this.IsPopup = isPopup;
            this.SearchTokens.AddRange(ComponentUtil.Tokenize(this.Caption));
            this.SearchTokens.AddRange(ComponentUtil.Tokenize(this.Shortcut));
        }

        /// <summary>
        /// Caption and icon text go through the base constructor, so the caption and the shortcut
        /// are both tokenized for search. For example, caption "Price Chart" with shortcut "PC"
        /// gives the tokens "Price", "Chart" and "PC".
        /// </summary>
        public Component(String id, String caption, String tooltip, String shortcut, String iconText, Boolean isPopup) : base(caption, tooltip, iconText)
        {
            this.ID = id;
            this.Shortcut = shortcut;
            this.IsPopup = isPopup;
            this.SearchTokens.AddRange(ComponentUtil.Tokenize(this.Caption));
            this.SearchTokens.AddRange(ComponentUtil.Tokenize(this.Shortcut));
        }

        public override string DisplayText
        {
            get { return this.Caption; }
            set { this.Caption = value; }
        }

        public override string ComponentID
        {
            get { return ID; }
        }

        public override string ToString()
        {
            return "Component: " + ID;
        }
    }

    /// <summary>
    /// A category node. Its children are kept in order, and its expanded state is bound to the view
    /// through PropertyChanged.
    /// </summary>
    public class ComponentMenu : ComponentNode
    {
        private Boolean _categoryExpanded;

        public String DisplayName { get; set; }
        /// <summary>
        /// Menus keep a real child list, unlike the empty list that the base returns for leaves.
        /// </summary>
        public override List<ComponentNode> Children { get; protected set; }

        public ComponentMenu(String displayName)
        {
            this.CategoryExpanded = false;
            this.DisplayName = displayName;
            this.Children = new List<ComponentNode>();
            this.SearchTokens.AddRange(ComponentUtil.Tokenize(this.DisplayName));
        }
        /// <summary>
        /// The tree root "All Displays" is built with addSearchTokens false, so the root name is
        /// never added to its descendants' tokens.
        /// </summary>
        public ComponentMenu(String displayName, Boolean addSearchTokens)
        {
            this.CategoryExpanded = false;
            this.DisplayName = displayName;
            this.Children = new List<ComponentNode>();
            if (addSearchTokens)
            {
                this.SearchTokens.AddRange(ComponentUtil.Tokenize(this.DisplayName));
            }
        }
        public ComponentMenu(String displayName, String tooltip, String iconText) : base(displayName, tooltip, iconText)
        {
            this.CategoryExpanded = false;
            this.DisplayName = displayName;
            this.Children = new List<ComponentNode>();
            this.SearchTokens.AddRange(ComponentUtil.Tokenize(this.DisplayName));
        }
        public override Boolean IsCategory { get { return true; } }

        public override string DisplayText
        {
            get { return this.DisplayName; }
            set { this.DisplayName = value; }
        }

        /// <summary>
        /// Returns the first child menu whose DisplayName is a prefix of the argument, not only an
        /// exact match. "Charts Extra" finds a menu named "Charts", and a menu with an empty name
        /// matches any argument.
        /// </summary>
        public ComponentNode FindSubMenu(String displayName)
        {
            foreach (var child in Children)
            {
                var menu = child as ComponentMenu;
                if (menu != null)
                {
                    if (displayName.StartsWith(menu.DisplayName))
                    {
                        return child;
                    }
                }
            }
            return null;
        }

        public override bool CategoryExpanded
        {
            get
            {
                return this._categoryExpanded;
            }
            // Raises PropertyChanged so that a bound view opens or closes the category.
            set
            {
                this._categoryExpanded = value;
                this.RaisePropertyChanged("CategoryExpanded");
            }
        }

        /// <summary>
        /// Attaches the child and sets its depth to one below this menu. The child also gets a copy
        /// of this menu's tokens as they are now, so a menu must be attached to its own parent
        /// before its children are added if they are to carry the names of all their ancestors.
        /// </summary>
        public override void Add(ComponentNode child)
        {
            this.Children.Add(child);
            child.Parent = this;
            child.Depth = Depth + 1;
            child.SearchTokens.AddRange(SearchTokens);
        }

        public override string ToString()
        {
            return "Menu: " + DisplayName;
        }
    }

    /// <summary>
    /// A leaf that asks the user for a local file and passes the chosen path to the display as one
    /// named argument.
    /// </summary>
    public class Custom : ComponentNode
    {
        private Boolean _hasLaunchParametersBeenCalled;

        public String Component { get; private set; }
        public String CusCaption { get; private set; }
        public String FileType { get; private set; } 
        public String Argument { get; private set; }

        private String _extraFile = String.Empty;

        /// <summary>
        /// The component name is also passed as the tooltip to the base constructor, and an empty
        /// icon text makes the base build one from the caption.
        /// </summary>
        public Custom(String component, String caption, String fileType, String argument) : base(caption, component, "")
        {
            this.Component = component;
            this.CusCaption = caption;
            this.FileType = fileType;
            this.Argument = argument;
            this.SearchTokens.AddRange(ComponentUtil.Tokenize(this.CusCaption));
        }

        public override string DisplayText
        {
            get { return this.CusCaption; }
            set { this.CusCaption = value; }
        }

        public override string ComponentID
        {
            get { return this.Component; }
        }

        /// <summary>
        /// Shows a standard open-file dialog that starts in the workspace path from
        /// ComponentUtil.State. On success it returns a single pair {Argument: full path} and keeps
        /// the path for GetExtraFiles; if the user cancels or chooses no file, it returns null.
        /// </summary>
        public override Dictionary<string, string> GetLaunchParameters()
        {
            _hasLaunchParametersBeenCalled = true;
            var arguments = new Dictionary<string, string>();

            var thread = Thread.CurrentThread;
            var fileDialog = new OpenFileDialog();
            fileDialog.Title = "Select custom file for " + Caption;
            fileDialog.Filter = "All Files|*.*|XML|*.xml|Excel Spreadsheets|*.xls";
            fileDialog.InitialDirectory = ComponentUtil.State.WorkspacePath;
            if (fileDialog.ShowDialog() == true)
            {
                if (fileDialog.FileName != String.Empty)
                {
                    _extraFile = fileDialog.FileName;
                    arguments.Add(Argument, fileDialog.FileName);
                    return arguments;
                }
            }
            return null;
        }

        /// <summary>
        /// Returns the path kept by the last successful GetLaunchParameters call, as a one-item
        /// set.
        /// </summary>
        public override HashSet<string> GetExtraFiles()
        {
            return new HashSet<String>() { _extraFile };
        }
    }

    /// <summary>
    /// A leaf whose file is chosen through a hosted HTML file dialog and not a local one; the
    /// display gets the file's path with the extension removed.
    /// </summary>
    public class CustomOnline : Custom
    {
        public CustomOnline(String component, String caption, String fileType, String argument) : base(component, caption, fileType, argument)
        {
        }

        /// <summary>
        /// Example with FileType "ICS_CHART": "/a/b/ns:MyChart.ICS_CHART" gives filename
        /// "/a/b/ns:MyChart", display part "MyChart", caption "&lt;Component&gt;: MyChart", and the
        /// pair {Argument: "/a/b/ns:MyChart"}. The node's DisplayText and Tooltip are changed as a
        /// side effect, so the tree entry is renamed after each choice.
        /// </summary>
        public override Dictionary<String, String> GetLaunchParameters()
        {
            string path = LaunchFileDialog();

            // EndsWith is case-sensitive here, so a path whose extension differs in case from
            // FileType is refused. A cancelled dialog gives null or blank, which also returns
            // null.
            if (String.IsNullOrWhiteSpace(path) || !path.EndsWith("." + FileType))
            {
                return null;
            }

            // LastIndexOf removes only the final extension, even if the same text appears earlier
            // in the path. A path that is only the extension leaves a blank name and returns null.
            string filename = path.Substring(0, path.LastIndexOf("." + FileType));
            if (String.IsNullOrWhiteSpace(filename))
            {
                return null;
            }

            // sections of the path for displaying a pretty name
            string[] parts = filename.Contains("/") ? filename.Split('/') : null;
            string displayName = (parts == null) ? filename : parts.LastOrDefault();

            // chop off custom namespace, if any
            if (!String.IsNullOrEmpty(displayName) && displayName.Contains(":"))
            {
                displayName = displayName.Split(':').LastOrDefault();
            }

            DisplayText = String.IsNullOrEmpty(displayName) ? Component + ": Custom..." : Component + ": " + displayName;
            Tooltip = DisplayText;

            // the launch parameters for the dialog don't allow the extension to be added
            return new Dictionary<String, String>() { { Argument, filename } };
        }

        /// <summary>
        /// Hook for subclasses to add keys to the dialog arguments before they are serialized; the
        /// base adds nothing.
        /// </summary>
        protected virtual void AddFilePathInformation(ref Dictionary<String, String> arguments)
        {
        }

        /// <summary>
        /// Sends EXTENSION, MODE and any subclass keys to the "file-dialogs" service as one JSON
        /// string, shows the dialog modally and returns its first result. It returns null if the
        /// dialog gives no results or if any exception is thrown, and such exceptions are logged.
        /// </summary>
        private string LaunchFileDialog()
        {
            try
            {
                using (HtmlDialog d = new HtmlDialog())
                {
                    var arguments = new Dictionary<String, String>();
                    arguments["EXTENSION"] = FileType;
                    arguments["MODE"] = "OPEN";
                    AddFilePathInformation(ref arguments);
                    d.Service = "file-dialogs";
                    d.Arguments = new String[] { JsonConvert.SerializeObject(arguments) };
                    d.Url = "";
                    d.ShowModal();
                    if (d.DialogResults.Length > 0)
                    {
                        return d.DialogResults[0];
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.LogException(ex, "Failed to get CustomOnline component");
            }
            return null;
        }        
    }

    /// <summary>
    /// An online custom node whose file type is fixed to "ICS_CHART", whatever the XML says, and
    /// whose dialog gets extra path keys.
    /// </summary>
    public class CustomCharting : CustomOnline
    {
        public CustomCharting(String component, String caption, String argument) : base(component, caption, "ICS_CHART", argument)
        {
        }

        protected override void AddFilePathInformation(ref Dictionary<String, String> arguments)
        {
            arguments["REMAP"] = "/public/cc/ics_charts/";
            arguments["ROOTDIRS"] = "c,p,sc,f";
        }
    }

    /// <summary>
    /// A leaf for one named profile. Opening it passes the profile name under the configured
    /// argument name.
    /// </summary>
    public class ProfileList : ComponentNode
    {
        public String ProfileName { get; private set; }
        public String ProfileType { get; private set; }
        public String Component { get; private set; }
        public String Argument { get; private set; }

        public ProfileList(String profileName, String profileType, String component, String argument)
        {
            this.ProfileName = profileName;
            this.ProfileType = profileType;
            this.Component = component;
            this.Argument = argument;
            this.SearchTokens.AddRange(ComponentUtil.Tokenize(this.ProfileName));
        }

        public override string DisplayText
        {
            get { return this.ProfileName; }
            set { this.ProfileName = value; }
        }

        public override string ComponentID
        {
            get { return this.Component; }
        }

        public override string ToString()
        {
            return "ProfileList - name: " + ProfileName + ", type: " + ProfileType + ", component: " + Component + ", arg: " + Argument;
        }

        public override Dictionary<String, String> GetLaunchParameters()
        {
            Dictionary<String, String> arguments = new Dictionary<String, String>();
            arguments.Add(this.Argument, this.ProfileName);
            return arguments;
        }
    }

    /// <summary>
    /// A leaf for one open application tab, named by the tab state. Its DisplayText setter ignores
    /// the value, so the name cannot be changed through it.
    /// </summary>
    public class ComponentTab : ComponentNode
    {
        public ComponentTab(String name, String instanceGUID, String typeGUID, String fullName) : base()
        {
            Name = name;
            InstanceGUID = instanceGUID;
            TypeGUID = typeGUID;
            FullName = fullName;
        }

        String Name { get; set; }
        public String FullName { get; set; }
        public String InstanceGUID { get; set; }
        public String TypeGUID { get; set; }

        public override string DisplayText
        {
            get { return Name; }
            set { }
        }
    }


    /// <summary>
    /// Holds the loaded tree and a flat list of its nodes. Every search and hit reset walks that
    /// list.
    /// </summary>
    public class ComponentTree
    {
        private ComponentMenu root = new ComponentMenu("default");
        /// <summary>
        /// A preorder snapshot taken when the tree is loaded. Nodes attached to the tree later are
        /// not searched unless the list is rebuilt.
        /// </summary>
        private List<ComponentNode> components = new List<ComponentNode>();

        public ComponentMenu Root
        {
            get { return root; }
        }

        /// <summary>
        /// Reads the value as AARRGGBB, so 0x80FF0000 gives alpha 0x80 and pure red. The XML
        /// colours use ComponentUtil.ToColor, which orders the bytes differently.
        /// </summary>
        private static Color ToColor(UInt32 argb)
        {
            return Color.FromArgb(
                (byte)((argb >> 24) & 0xFF),
                (byte)((argb >> 16) & 0xFF),
                (byte)((argb >> 8) & 0xFF),
                (byte)((argb >> 0) & 0xFF)
            );
        }

        /// <summary>
        /// A tab state with a non-null Children list, even an empty one, becomes a menu; any other
        /// tab state becomes a ComponentTab leaf. The menu is attached before recursion, so its
        /// children get the right depth and inherit the parent's tokens, including "Tabs".
        /// </summary>
        private void AddTabs(ComponentMenu menu, List<ApplicationState.TabState> tabs)
        {
            foreach (ApplicationState.TabState tab in tabs)
            {
                if (tab.Children != null)
                {
                    ComponentNode tabMenu = new ComponentMenu(tab.Name);
                    menu.Add(tabMenu);
                    this.AddTabs(tabMenu as ComponentMenu, tab.Children);
                    tabMenu.ForegroundColor = ToColor(tab.Foreground);
                    tabMenu.BackgroundColor = ToColor(tab.Background);
                    tabMenu.IconText = tab.IconText;
                }
                else
                {
                    ComponentNode component = new ComponentTab(tab.Name, tab.Id, tab.TypeId, tab.FullName);
                    menu.Add(component);
                    component.ForegroundColor = ToColor(tab.Foreground);
                    component.BackgroundColor = ToColor(tab.Background);
                    component.IconText = tab.IconText;
                }
            }
        }

        public ComponentTree()
        {
            // nothing here
        }

        /// <summary>
        /// The parsed tree is pruned and rearranged inside LoadComponentTree before "Tabs" is
        /// added, so tab menus with no leaves stay in the tree. The flat list is built last, so it
        /// includes the tabs.
        /// </summary>
        public ComponentTree(Boolean load, List<ApplicationState.TabState> tabs)
        {
            if (!load)
            {
                return;
            }
            root = ComponentUtil.LoadComponentTree();

            var pageMenu = new ComponentMenu("Tabs");
            root.Add(pageMenu);
            AddTabs(pageMenu, tabs);
            components = ComponentUtil.ComponentTreeToList(root);
        }

        public void ResetSearchHits()
        {
            foreach (ComponentNode node in components)
            {
                node.ResetHits();
            }
        }

        public delegate void SearchCompleteDelegate();

        /// <summary>
        /// Runs the search on a new thread and then queues onComplete on the dispatcher of the
        /// calling thread, so the callback runs on that thread, normally the UI thread. Both the
        /// search and the callback take a lock on the tree, so a callback cannot run while another
        /// search is still changing the hit counts.
        /// </summary>
        public void SearchAsync(String pattern, SearchCompleteDelegate onComplete)
        {
            SearchCompleteDelegate lockedOnComplete = new SearchCompleteDelegate(() =>
            {
                lock (this)
                {
                    onComplete();
                }
            });

            Dispatcher dispatcher = Dispatcher.CurrentDispatcher;
            new Thread(() =>
            {
                lock (this)
                {
                    Search(pattern);
                }
                dispatcher.BeginInvoke(lockedOnComplete);
            }).Start();
        }
        /// <summary>
        /// Clears every hit count and then tests each node on its own; Hit pushes counts upward to
        /// the menus. A blank pattern tokenizes to one empty string, which IndexOf finds in any
        /// token, so every leaf with at least one token is hit.
        /// </summary>
        public void Search(String pattern)
        {
            ResetSearchHits();
            List<String> searchTokens = ComponentUtil.Tokenize(pattern);
            foreach (ComponentNode node in components)
            {
                Search(node, searchTokens);
            }
        }

        /// <summary>
        /// A leaf matches only if every search token appears, ignoring case, inside at least one of
        /// its own tokens. For example, "fx rate" matches tokens "FX" and "Rates", but "fx gold"
        /// does not. Categories are skipped, because they get their counts from their leaves.
        /// </summary>
        private void Search(ComponentNode node, List<String> searchTokens)
        {
            if (node.IsCategory)
            {
                return;
            }

            foreach (String searchToken in searchTokens)
            {
                Boolean foundToken = false;
                foreach (String nodeToken in node.SearchTokens)
                {
                    if (nodeToken.IndexOf(searchToken, StringComparison.OrdinalIgnoreCase) >= 0)
                    {
                        foundToken = true;
                        break;
                    }
                }
                if (!foundToken)
                {
                    return;
                }
            }

            node.Hit();
        }

        /// <summary>
        /// Because hits propagate upward, a category has Hits above zero only if some leaf beneath
        /// it matched. This call only opens categories and never closes those already open.
        /// </summary>
        public void ExpandCategoriesWithSearchHits()
        {
            foreach (ComponentNode c in components)
            {
                if (c != null && c.IsCategory)
                {
                    if (c.Hits > 0)
                    {
                        var menu = c as ComponentMenu;
                        if (menu != null)
                        {
                            menu.CategoryExpanded = true;
                        }
                    }
                }
            }
        }
    }

    /// <summary>
    /// Static helpers that build the tree from the insert-menu XML and read the shared application
    /// state.
    /// </summary>
    public static class ComponentUtil
    {
        private const String MARQUEE_COMPONENTS_XML = "txtfile:MARQUEE_ADDITIONAL_DISPLAYS_XML";
        private const int MAX_ICON_TEXT_LENGTH = 4;

        // Utility class for reading all the components
        public static ApplicationState State { get; set; }

        /// <summary>
        /// Fetches the ADDITIONAL_DISPLAYS resource, parses its InsertMenu element under a new root
        /// named "All Displays", then prunes and rearranges the tree. A COM failure or a parse
        /// exception returns the tree as it stands at that point, without pruning or rearranging.
        /// </summary>
        public static ComponentMenu LoadComponentTree()
        {
            Logger.Info();
            var tree = new ComponentMenu("All Displays", false);

            String additionalDisplaysXml = "";
            try
            {
                var executor = new BelreVo.Interop.DataService.ExecutorClass();
                var request = executor.CreateRequest("MarqueeResourceService", "");
                request.SetParameter(BelreVo.Interop.DataService.ParameterType_t.Request, "RESOURCE", "ADDITIONAL_DISPLAYS");
                var response = executor.Execute(request);
                if (response.RequestSucceeded())
                {
                    additionalDisplaysXml = response.DataAsString;
                }
                else
                {
                    Logger.Error("Failed to fetch AdditionalDisplays from Data Service, error: " + response.StatusCode + ": " + response.StatusText);
                }
                Logger.Info("fetched component menu");
            }
            catch (COMException comEx)
            {
                Logger.LogException(comEx, "exception while fetching marquee components from data service");
                return tree;
            }

            try
            {
                var settings = new XmlReaderSettings
                {
                    CloseInput = true,
                    IgnoreComments = true,
                    IgnoreWhitespace = true,
                };
                // Any exception from the parse, for example a colour that is not valid hex, aborts
                // the whole parse, so nodes after the bad element are not added.
                using (var reader = XmlReader.Create(new StringReader(additionalDisplaysXml), settings))
                {
                    ParseInsertMenu(reader, tree);
                }
                Logger.Info("parsed insert menu");
            }
            catch (Exception ex)
            {
                Logger.LogException(ex, "exception while parsing insert menu");
                return tree;
            }

            PruneComponents(tree);
            Logger.Info("pruned component tree");

            RearrangeToPreventSingleChildren(tree);
            Logger.Info("rearranged tree to prevent single children");

            return tree;
        }

        /// <summary>
        /// Only the first node named InsertMenu is parsed. Nodes before it are read past, and
        /// anything after its content is not read.
        /// </summary>
        private static void ParseInsertMenu(XmlReader reader, ComponentNode componentTree)
        {
            Boolean hasRead = false;
            while (reader.Read())
            {
                if (reader.Name == "InsertMenu")
                {
                    ParseComponents(reader, componentTree);
                    hasRead = true;
                    break;
                }
            }

            if (!hasRead)
            {
                Logger.Error("InsertMenu not found in xml");
            }
        }

        /// <summary>
        /// Turns the XML under InsertMenu into tree nodes by following reader depth. A deeper node
        /// moves parent down to the last child added, and a shallower one moves it back up one
        /// level. Each closing tag is its own shallower node with no Type attribute, so parent
        /// climbs one level for each closing tag. The loop stops once the reader leaves
        /// InsertMenu's content.
        /// </summary>
        private static void ParseComponents(XmlReader reader, ComponentNode parent)
        {
            int readDepth = reader.Depth + 1;
            int priorDepth = readDepth;
            Boolean skipping = false;

            // One application interop object is created for the whole parse and is used for every
            // access and shortcut check. If it cannot be created, nothing is added.
            BelreVoAppInternal app = null;
            try
            {
                app = new BelreVoAppInternalClass();
            }
            catch (COMException ex)
            {
                Logger.LogException(ex, "exception creating app interop");
                return;
            }

            while (reader.Read())
            {
                if (reader.Depth < readDepth)
                {
                    break;
                }

                // After an element gives no nodes (unknown type, no access or missing profiles),
                // its deeper content is skipped, so its whole subtree is left out.
                if (skipping && reader.Depth > priorDepth)
                {
                    continue;
                }
                skipping = false;

                if (reader.Depth < priorDepth)
                {
                    parent = parent.Parent;
                }
                else if (reader.Depth > priorDepth)
                {
                    // If the last child is a leaf, parent becomes that leaf, and the nested
                    // elements below it are not attached, because Add runs only for categories.
                    if (parent.Children.Count > 0)
                    {
                        parent = parent.Children[parent.Children.Count - 1];
                    }
                    else
                    {
                        Logger.Error("invalid parent");
                    }
                }
                priorDepth = reader.Depth;

                IList<ComponentNode> components = null;

                switch (reader.GetAttribute("Type"))
                {
                    case "Menu":
                        components = ParseMenu(reader);
                        break;
                    case "Component":
                        components = ParseComponent(reader, app);
                        break;
                    case "Custom":
                        components = ParseCustom(reader, app);
                        break;
                    case "CustomOnline":
                        components = ParseCustomOnline(reader, app);
                        break;
                    case "ProfileList":
                        components = ParseProfileList(reader, app);
                        break;
                }

                if (components == null)
                {
                    skipping = true;
                    continue;
                }

                // A ProfileList element can give several nodes; each one gets the colour and
                // newly-added attributes of the same element.
                foreach (var component in components)
                {
                    String fgColor = reader.GetAttribute("FGColor");
                    if (fgColor != null)
                    {
                        if (fgColor.StartsWith("0x"))
                        {
                            fgColor = fgColor.Substring(2);
                        }
                        // Colours are hex, with or without a "0x" prefix, and an invalid value
                        // throws out of the parse.
                        component.ForegroundColor = ToColor(UInt32.Parse(fgColor, NumberStyles.HexNumber));
                    }
                    String bgColor = reader.GetAttribute("BGColor");
                    if (bgColor != null)
                    {
                        if (bgColor.StartsWith("0x"))
                        {
                            bgColor = bgColor.Substring(2);
                        }
                        component.BackgroundColor = ToColor(UInt32.Parse(bgColor, NumberStyles.HexNumber));
                    }

                    // A missing attribute gives null, which Convert.ToInt32 turns into 0, so
                    // false. "2" converts to true, because any value other than zero converts to
                    // true.
                    String newlyAdded = reader.GetAttribute("IsNewlyAdded");
                    try
                    {
                        // The newlyAdded string is either empty (empty element node) or "1" (one) or "0" (zero). 
                        // (No value is not the same as= "0".)
                        // We don't want exceptions here to skip all following nodes.
                        component.IsNewlyAdded = Convert.ToBoolean(Convert.ToInt32(newlyAdded));
                    }
                    catch (FormatException ex)
                    {
                        Logger.LogException(ex, "format exception converting newlyAdded property");
                    }
                    catch (OverflowException ex)
                    {
                        Logger.LogException(ex, "overflow exception converting newlyAdded property");
                    }
                    if (parent.IsCategory)
                    {
                        parent.Add(component);
                    }
                }
            }
        }

        /// <summary>
        /// Reads the value as AABBGGRR: bits 24-31 are alpha, bits 0-7 red, 8-15 green and 16-23
        /// blue. So "0xFF0000CC" is opaque red.
        /// </summary>
        private static Color ToColor(UInt32 argb)
        {
            return Color.FromArgb(
                (byte)((argb >> 24) & 0xFF),
                (byte)((argb >> 0) & 0xFF),
                (byte)((argb >> 8) & 0xFF),
                (byte)((argb >> 16) & 0xFF)
            );
        }

        /// <summary>
        /// Returns null if the user has no access or the shortcut lookup fails, and that element's
        /// subtree is then skipped. Shortcuts beginning with "@@" are replaced by an empty one.
        /// </summary>
        private static IList<ComponentNode> ParseComponent(XmlReader reader, BelreVoAppInternal app)
        {
            String componentName = reader.GetAttribute("Id");
            if (!HasAccess(componentName, app))
            {
                return null;
            }

            String shortcut = "";
            try
            {
                shortcut = app.GetFactSearchShortcut(componentName);
            }
            catch (COMException ex)
            {
                Logger.LogException(ex, "exception while getting component shortcut");
                return null;
            }

            String componentCaption = reader.GetAttribute("Caption");
            String componentTooltip = reader.GetAttribute("Tooltip");
            String componentIconText = reader.GetAttribute("IconText");
            if (shortcut.StartsWith("@@"))
            {
                shortcut = string.Empty;
            }
            // The popup flag comes from the shared State, which must be set before loading.
            bool isPopup = State.PopupComponents.Contains(componentName);
            Component component = new Component(componentName, componentCaption, componentTooltip, shortcut, componentIconText, isPopup);

            var result = new List<ComponentNode>();
            result.Add(component);
            return result; 
        }

        /// <summary>
        /// Menus are built without any access check; menus that end up with no leaves are removed
        /// later by PruneComponents.
        /// </summary>
        private static IList<ComponentNode> ParseMenu(XmlReader reader)
        {
            String menuName = reader.GetAttribute("DisplayName");
            String menuTooltip = reader.GetAttribute("Tooltip");
            String menuIconText = reader.GetAttribute("IconText");
            ComponentMenu menu = new ComponentMenu(menuName, menuTooltip, menuIconText);

            var result = new List<ComponentNode>();
            result.Add(menu);
            return result;
        }

        private static IList<ComponentNode> ParseCustom(XmlReader reader, BelreVoAppInternal app)
        {
            String componentName = reader.GetAttribute("Component");
            if (!HasAccess(componentName, app))
            {
                return null;
            }
            String componentCaption = reader.GetAttribute("Caption");
            String componentFileType = reader.GetAttribute("FileType");
            String componentArgument = reader.GetAttribute("Argument");
            Custom component = new Custom(componentName, componentCaption, componentFileType, componentArgument);

            var result = new List<ComponentNode>();
            result.Add(component);
            return result;
        }

        /// <summary>
        /// The caption is prefixed with the component name, for example "Interactive Charting:
        /// Open...". The "Interactive Charting" component always gets the charting subclass.
        /// </summary>
        private static IList<ComponentNode> ParseCustomOnline(XmlReader reader, BelreVoAppInternal app)
        {
            String componentName = reader.GetAttribute("Component");
            if (!HasAccess(componentName, app))
            {
                return null;
            }
            String componentCaption = componentName + ": " + reader.GetAttribute("Caption");
            String componentFileType = reader.GetAttribute("FileType");
            String componentArgument = reader.GetAttribute("Argument");
            CustomOnline component;

            if (componentName == "Interactive Charting")
            {
                component = new CustomCharting(componentName, componentCaption, componentArgument);
            }
            else
            {
                component = new CustomOnline(componentName, componentCaption, componentFileType, componentArgument);
            }

            var result = new List<ComponentNode>();
            result.Add(component);
            return result;
        }

        /// <summary>
        /// Creates one leaf per profile listed in State.ProfileListMap under the element's Id. A
        /// missing or empty list returns null, so the element's subtree is skipped.
        /// </summary>
        private static IList<ComponentNode> ParseProfileList(XmlReader reader, BelreVoAppInternal app)
        {
            String componentName = reader.GetAttribute("Component");
            if (!HasAccess(componentName, app))
            {
                return null;
            }
            String profileTypeName = reader.GetAttribute("Id");
            String argumentName = reader.GetAttribute("Arg");

            List<String> profiles;
            if (!State.ProfileListMap.TryGetValue(profileTypeName, out profiles))
            {
                Logger.Error("profile type not found: " + profileTypeName);
                return null;
            }
            if (profiles == null || profiles.Count == 0)
            {
                Logger.Info("no profiles found for type: " + profileTypeName);
                return null;
            }

            var result = new List<ComponentNode>();
            foreach (var profile in profiles)
            {
                ProfileList component = new ProfileList(profile, profileTypeName, componentName, argumentName);
                String iconText = component.DisplayText.Replace(" ", "");
                // Icon text is the first four non-space characters of the profile name,
                // upper-cased: "my profile" becomes "MYPR" and "ab" becomes "AB".
                component.IconText = iconText.Length < MAX_ICON_TEXT_LENGTH ? iconText.ToUpper() : iconText.Substring(0, MAX_ICON_TEXT_LENGTH).ToUpper();
                component.Shortcut = "@" + component.IconText;
                // The caption and tooltip show the profile type before the name, while DisplayText
                // and search still use the bare profile name.
                component.Caption = profileTypeName + ": " + component.DisplayText;
                component.Tooltip = component.Caption;
                result.Add(component);
            }
            return result;
        }

        /// <summary>
        /// Returns the number of leaves under a node, counting a leaf as 1. Every child category
        /// whose count is 0 is removed, so menus that are empty or hold only empty menus disappear.
        /// For example, a menu holding one empty menu and two leaves returns 2 and loses the empty
        /// menu. The node passed in is never removed itself.
        /// </summary>
        private static int PruneComponents(ComponentNode node)
        {
            if (node.IsCategory)
            {
                Int32 pruneCount = 0;
                List<ComponentNode> childrenToPrune = new List<ComponentNode>();
                foreach (var child in node.Children)
                {
                    Int32 childPruneCount = PruneComponents(child);
                    pruneCount += childPruneCount;
                    if (childPruneCount == 0)
                    {
                        childrenToPrune.Add(child);
                    }
                }
                // Removal waits until after the loop, because removing from Children while
                // iterating it would throw.
                foreach (var child in childrenToPrune)
                {
                    node.Children.Remove(child);
                }
                return pruneCount;
            }
            return 1;
        }

        private static void RearrangeToPreventSingleChildren(ComponentNode node)
        {
            ComponentNode root = node;
            // A menu with exactly one child is replaced in its parent by that child, at the same
            // index. The loop then repeats on the child, so a chain of single-child menus
            // collapses to its first node with more than one child, or to a leaf. A node with no
            // parent is not collapsed; its children are rearranged instead.
            if (root.Children.Count == 1 && root.Parent != null)
            {
                while (root.Children.Count == 1)
                {
                    ComponentNode singleChild = root.Children[0];
                    // The first pass needs a non-null Parent, but later passes also use the parent
                    // of the replacing child, which is the same menu.
                    ComponentMenu parent = root.Parent;
                    Int32 index = parent.Children.IndexOf(root);
                    parent.Children.Remove(root);
                    parent.Children.Insert(index, singleChild);
                    singleChild.Parent = parent;
                    // Only the moved child's own depth is reset; depths further down keep their
                    // old values.
                    singleChild.Depth = parent.Depth + 1;

                    root = singleChild;
                }
            }
            else
            {
                // A node that is not collapsed is walked in order; a child replaced during the
                // walk keeps its index.
                for (Int32 i = 0; i < node.Children.Count; ++i)
                {
                    RearrangeToPreventSingleChildren(node.Children[i]);
                }
            }
        }

        public static List<ComponentNode> ComponentTreeToList(ComponentNode componentTree)
        {
            var result = new List<ComponentNode>();
            ComponentTreeToList(componentTree, result);
            return result;
        }

        /// <summary>
        /// Preorder: each node comes before its descendants and siblings keep their order, so the
        /// list can be rebuilt in tree order.
        /// </summary>
        private static void ComponentTreeToList(ComponentNode node, List<ComponentNode> componentList)
        {
            componentList.Add(node);
            if (node.Children == null)
            {
                return;
            }
            foreach (var child in node.Children)
            {
                ComponentTreeToList(child, componentList);
            }
        }

        /// <summary>
        /// Only nodes of type Component are mapped by ID; other leaf types are left out, and when
        /// two share an ID, the first one in the list wins.
        /// </summary>
        public static Dictionary<String, Component> GenerateComponentMap(List<ComponentNode> nodes)
        {
            var componentMap = new Dictionary<String, Component>();
            foreach (var node in nodes)
            {
                var c = node as Component;
                if (c != null)
                {
                    if (!componentMap.ContainsKey(c.ID))
                    {
                        componentMap.Add(c.ID, c);
                    }
                }
            }
            return componentMap;
        }

        /// <summary>
        /// Returns the root first, followed by its direct child categories only; nested menus are
        /// not listed.
        /// </summary>
        public static List<ComponentNode> GenerateCategoryList(ComponentMenu root)
        {
            var categoryList = new List<ComponentNode>();
            foreach (var child in root.Children)
            {
                if (child.IsCategory)
                {
                    categoryList.Add(child);
                }
            }
            categoryList.Insert(0, root);
            return categoryList;
        }


        /// <summary>
        /// A COM failure counts as no access, so the element and its subtree are left out of the
        /// tree.
        /// </summary>
        private static Boolean HasAccess(String component, BelreVoAppInternal app)
        {
            try
            {
                return app.HasComponentAccess(component);
            }
            catch (COMException ex)
            {
                Logger.LogException(ex, "exception getting component access");
                return false;
            }
        }

        private static readonly char[] TOKEN_SEPARATORS = { ' ', ',' };

        /// <summary>
        /// Trims the ends and splits on spaces and commas without dropping empty entries: "a, b"
        /// gives "a", "" and "b", and "" gives a single empty token.
        /// </summary>
        public static List<String> Tokenize(String foo)
        {
            return new List<String>(foo.Trim().Split(TOKEN_SEPARATORS));
        }


    }


}
