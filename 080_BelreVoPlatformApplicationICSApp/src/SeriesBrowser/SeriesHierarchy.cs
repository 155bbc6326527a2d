/*
 * Shared, MEF-exported service that builds the series menu from the series library XML and indexes
 * each menu item for prefix search. The constructor only loads the XML. The menu is produced by
 * Initialize, passed as the factory of an ObservableAsynchronousLazy with an empty starting value.
 * Initialize walks the 'standard' menu, creates SeriesSubmenu and SeriesItem nodes and inserts
 * each item into a MultiTernaryTree. It also subscribes to the engine's settings-applied event,
 * whose handler empties the tree and refills it from the built menu with fresh series groups.
 * ShouldShowItem applies the whitelist and frequency filter for both search and the tree display.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel.Composition;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Xml;
using BelreVo.Platform.Application.ICS.Application.Shell;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Composition;
using BelreVo.Platform.Application.ICS.General.ChartTypeBehavior;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using BelreVo.Platform.Application.ICS.Model.Services;

namespace BelreVo.Platform.Application.ICS.Application.SeriesBrowser
{
    [PartCreationPolicy(CreationPolicy.Shared)]
    [Export(typeof(SeriesHierarchy))] // This is a singleton we can export
    public class SeriesHierarchy : ObservableObject
    {
        #region Fields

        private readonly XmlDocument _seriesInfoXmlDocument;
        private ObservableAsynchronousLazy<IEnumerable<SeriesSubmenu>> _rootMenuOptions;
        /// <summary>
        /// Keyed by words; one item is inserted under several keys (name words, synonyms, parent
        /// name).
        /// </summary>
        private readonly MultiTernaryTree<SeriesItem> _menuItemTree;
        private readonly IServiceProvider _services;
        #endregion

        #region Properties
        #region API

        public ObservableAsynchronousLazy<IEnumerable<SeriesSubmenu>> RootMenuOptions
        {
            get { return _rootMenuOptions; }
        }

        #endregion

        #region Components

        /// <summary>
        /// Resolved through the application shell on each access instead of being cached.
        /// </summary>
        private EngineProxy _engineProx
        {
            get
            {
                return _services.GetService<IChartingApplication>().ShellViewModel.ChartApplication.Engine;
            }
        }
        #endregion

        #endregion

        #region Methods

        public IEnumerable<SeriesItem> GetSeriesItemsMatchingPrefix(String prefix)
        {
            return _menuItemTree.GetPrefixMatches(prefix);
        }

        /// <summary>
        /// The whitelist must not be null. Filtering runs after the prefix lookup, so the tree
        /// returns every prefix match first.
        /// </summary>
        public IEnumerable<SeriesItem> GetSeriesItemsMatchingPrefix(String prefix, ISet<String> seriesIdWhitelist,
                                                                    FrequencySetting relevantFrequency)
        {
            Contract.Requires(null != seriesIdWhitelist);
            return GetSeriesItemsMatchingPrefix(prefix)
                   .Where(ser => ShouldShowItem(ser, seriesIdWhitelist, relevantFrequency));
        }

        #endregion

        #region Constructors

        [ImportingConstructor]
        public SeriesHierarchy([UIServices]IServiceProvider services)
        {
            if (services == null)
                throw new ArgumentNullException("services");
            // GetServiceOrThrow throws when no resource manager is registered. The XML string is
            // parsed immediately, so malformed XML fails construction.
            var loader = services.GetServiceOrThrow<IStaticResourceManager>();
            _seriesInfoXmlDocument = new XmlDocument();
            _seriesInfoXmlDocument.LoadXml(loader.SeriesLibraryXml);
            _rootMenuOptions = new ObservableAsynchronousLazy<IEnumerable<SeriesSubmenu>>(Enumerable.Empty<SeriesSubmenu>(), Initialize);
            _services = services;
            // The tree starts empty and is filled only as PopulateSubMenu builds items, so prefix
            // searches find nothing before RootMenuOptions has been initialized.
            _menuItemTree = new MultiTernaryTree<SeriesItem>(false);
        }
        #endregion

        #region Event Handlers
        private IEnumerable<SeriesSubmenu> Initialize()
        {
            var tmp = new Collection<SeriesSubmenu>();
            // Only submenu children of the menu whose id is 'standard' under the addseries root
            // are read; each becomes a top-level submenu with no parent.
            foreach (
                var node in
                    _seriesInfoXmlDocument.DocumentElement.SelectNodes("/addseries/menu[@id='standard']/submenu")
                        .OfType<XmlNode>())
            {
                tmp.Add(PopulateSubMenu(node, null));
            }

            // Subscribed after the menu is built, so the settings handler always has a complete
            // RootMenuOptions to walk.
            _engineProx.OnApplicationSettingsApplied.Add(WeakEventHandler.Wrap<EventArgs>(this, OnApplicationSettingsChange));

            return tmp;
        }

        private SeriesSubmenu PopulateSubMenu(XmlNode submenuNode, SeriesSubmenu parent)
        {
            // A submenu element without a name attribute makes the indexer return null and the
            // Value access throw.
            var builtSubMenu = new SeriesSubmenu(parent, submenuNode.Attributes["name"].Value);
            Queue<XmlNode> nodesToParse = XmlDocUtils.ConvertXmlNodeListToQueueT(submenuNode.ChildNodes);
            while (nodesToParse.Count > 0)
            {
                var currentNode = nodesToParse.Dequeue();
                // Element names are compared in lower case, and submenus recurse to any depth.
                // Nodes that are neither submenu nor menuitem, such as comments, are skipped.
                if (currentNode.Name.ToLower() == @"submenu")
                {
                    builtSubMenu.AddMenuItem(PopulateSubMenu(currentNode, builtSubMenu));
                }
                else if (currentNode.Name.ToLower() == @"menuitem")
                {
                    SeriesBehaviorGroup series = null;
                    // The menuitem's inner text is looked up as a series group; an unknown id
                    // throws and aborts the whole menu build.
                    if (!_services.GetServiceOrThrow<ISeriesLibrary>().TryGetSeriesGroup(currentNode.InnerText, out series))
                    {
                        throw new ArgumentException("Series group not found");
                    }

                    var menuItem = new SeriesItem(builtSubMenu, series);

                    builtSubMenu.AddMenuItem(menuItem);
                    AddMenuItemToTree(menuItem);
                }
            }

            return builtSubMenu;
        }

        /// <summary>
        /// An intraday frequency hides items without intraday support, and a null frequency skips
        /// that check. An empty whitelist allows every id; otherwise the SeriesId must be listed,
        /// so whitelist {"A"} rejects item "B".
        /// </summary>
        private static bool IsSeriesItemValid(SeriesItem item, ISet<string> whitelist,
                                              FrequencySetting frequency)
        {
            if (frequency != null && frequency.Type == FrequencyType.Intraday && !item.SupportsIntraday)
                return false;
            return !whitelist.Any() || whitelist.Contains(item.SeriesId);
        }

        public static bool ShouldShowItem(SeriesMenuNode node, ISet<string> whiteList, FrequencySetting frequency)
        {
            Contract.Requires(null != node);
            Contract.Requires(null != whiteList);
            Contract.Requires(null != frequency);

            var submenu = node as SeriesSubmenu;
            var item = node as SeriesItem;

            // Historical frequency with an empty whitelist shows every node, submenus included,
            // without inspecting them.
            if (frequency.Type == FrequencyType.Historical && !whiteList.Any())
                return true;
            
            if (item != null)
                return IsSeriesItemValid(item, whiteList, frequency);
            
            if (submenu != null)
            {
                // Depth-first search with an explicit stack. A submenu is shown as soon as any
                // descendant item passes, and one with no passing items returns false. A child
                // that is neither item nor submenu throws.
                var nodes = new Stack<SeriesSubmenu>();
                nodes.Push(submenu);
                while (nodes.Any())
                    foreach (var child in nodes.Pop().MenuItems)
                    {
                        SeriesItem ser = child as SeriesItem;
                        SeriesSubmenu subMenu = child as SeriesSubmenu;
                        if (ser != null)
                        {
                            if (!IsSeriesItemValid(ser, whiteList, frequency))
                                continue;
                            return true;
                        }
                        if (subMenu != null)
                            nodes.Push(subMenu);
                        else throw new InvalidOperationException("Unexpected type found in SeriesHierachy");
                    }
                return false;
            }
            // Reached only for a node that is neither a SeriesItem nor a SeriesSubmenu.
            throw new ArgumentException();
        }

        /// <summary>
        /// Each item's SeriesGroup is refreshed from the library before it is reinserted, because
        /// AddMenuItemToTree indexes synonyms taken from that group. A series id missing from the
        /// library throws partway through, with the tree already cleared.
        /// </summary>
        private void OnApplicationSettingsChange(object sender, EventArgs args)
        {
            var seriesLib = _services.GetServiceOrThrow<ISeriesLibrary>();
            _menuItemTree.ClearTree();
            // now iterate over all the items and insert them into the tree and update their series group
            var iterator = new Stack<SeriesMenuNode>(RootMenuOptions.Value);
            // Walks every root submenu and its descendants; submenus are only traversed, items are
            // re-indexed.
            while (iterator.Count != 0)
            {
                var node = iterator.Pop();
                var item = node as SeriesItem;
                var submenu = node as SeriesSubmenu;
                if (item != null)
                {
                    SeriesBehaviorGroup group = null;
                    if (!seriesLib.TryGetSeriesGroup(item.SeriesId, out group))
                    {
                        throw new InvalidOperationException("Series group not found");
                    }
                    item.SeriesGroup = group;
                    AddMenuItemToTree(item);
                }
                else if (submenu != null)
                    foreach (var subItem in submenu.MenuItems)
                        iterator.Push(subItem);
            }
        }

        /// <summary>
        /// Indexes the item under each word of its name, each synonym both whole and word by word,
        /// and its parent submenu's name. A multi-word synonym can therefore be found by its full
        /// text or by any one of its words.
        /// </summary>
        private void AddMenuItemToTree(SeriesItem toAdd)
        {
            foreach (var word in toAdd.Name.GetWords())
                _menuItemTree.Insert(word, toAdd);
            foreach (var behavior in toAdd.SeriesGroup.Series)
            {
                foreach (String synonym in behavior.Synonyms)
                {
                    _menuItemTree.Insert(synonym, toAdd);
                    foreach (var word in synonym.GetWords())
                        _menuItemTree.Insert(word, toAdd);
                }
            }

            // Searching for a submenu's name then finds its direct items; deeper descendants are
            // not indexed under it.
            if (toAdd.Parent != null)
                _menuItemTree.Insert(toAdd.Parent.Name, toAdd);
        }
        #endregion
    }
}
