/*
 * Turns menu descriptions into XML menus for a chart and sends the chart's menu clicks back to the
 * registered callbacks. CreateMenu and UpdateMenu walk a MenuGenerator through MenuTraverser. Its
 * three handlers append Separator, MenuItem and SubMenu elements under a wrapper root and give
 * MenuItem entries a leaf ID. All menus share one leaf ID space, held in lookup tables keyed by
 * leaf ID and released by RemoveMenu. When the chart raises UserMenu, the clicked ID is looked up
 * in those tables and the stored action is called with the plot, an optional series ID and the
 * event data.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;

using BelreVo.Interop.WelleDorUnicode;

namespace BelreVo.Platform.Application.ICS.General
{
    public class ALVATECChartMenuManager : MenuManager<int>
    {
        /// <summary>
        /// Returns the inner XML of each menu's wrapper root, so callers get only the top-level
        /// elements, e.g. &lt;MenuItem ID="0"&gt;Zoom&lt;/MenuItem&gt;&lt;Separator /&gt;.
        /// </summary>
        public Dictionary<int, string> GetMenuXml()
        {
            Dictionary<int, string> returnObj = new Dictionary<int, string>();
            foreach (KeyValuePair<int, XmlDocument> kvPair in _menus)
            {
                returnObj.Add(kvPair.Key, kvPair.Value.DocumentElement.InnerXml);
            }
            return returnObj;
        }

        /// <summary>
        /// Leaf ID to its MenuItem element, for both entry kinds; its keys are the taken IDs that
        /// GetNextLeafID steps over.
        /// </summary>
        private Dictionary<int, XmlNode> _leaves = new Dictionary<int, XmlNode>();
        private HashSet<int> _leavesToggleable = new HashSet<int>();
        private Dictionary<int, Action<FDSChartMenuInfo>> _leafActions = new Dictionary<int, Action<FDSChartMenuInfo>>();
        private Dictionary<int, string> _leafToSeriesID = new Dictionary<int, string>();
        private Dictionary<int, XmlDocument> _menus = new Dictionary<int, XmlDocument>();
        /// <summary>
        /// Menu ID to the leaf IDs created for it, so RemoveMenu can clear every leaf table for
        /// that menu.
        /// </summary>
        private Dictionary<int, HashSet<int>> _menuLeaves = new Dictionary<int, HashSet<int>>();
        /// <summary>
        /// Only ever rises; see GetNextMenuID.
        /// </summary>
        private int _menuCounter = 0;

        // PRIVATE
        private ChartWrapper _chart;
        private int _actionCounter = 0;
        /// <summary>
        /// Start point of the next leaf ID search. A negative value throws; any other value is kept
        /// modulo 10000, so incrementing from 9999 wraps to 0 and a seed of 12345 becomes 2345.
        /// </summary>
        private int ActionCounter
        {
            get
            {
                return _actionCounter;
            }
            set
            {
                if (value < 0)
                    throw new ArgumentException("_actionCounter must be a number between 0 and 10000");
                _actionCounter = value % 10000;
            }
        }

        // CTORS
        public ALVATECChartMenuManager(ChartWrapper chart)
        {
            _chart = chart;
            // Clicks reach OnUserMenu through this subscription from construction on.
            _chart.UserMenu += OnUserMenu;
        }

        // METHODS
        private void OnUserMenu(object sender, UserMenuEventArgs args)
        {
            Action<FDSChartMenuInfo> userAction;
            // Only leaves built from MenuEntry have actions, so clicks on any other ID do nothing.
            if (_leafActions.TryGetValue(args.MenuID, out userAction))
            {
                string seriesID;
                // Entries whose Tag was not a string have no series ID and get string.Empty.
                if (!_leafToSeriesID.TryGetValue(args.MenuID, out seriesID))
                    seriesID = string.Empty;
                
                userAction(new FDSChartMenuInfo(args.Plot, seriesID, args.EventArrs));
            }
        }

        public override int CreateMenu(MenuGenerator gen)
        {
            object seedObj;
            // An int "seed" arg moves where leaf ID allocation starts; it goes through the
            // ActionCounter setter, so a negative seed throws before any menu is built.
            if (gen.Args.TryGetValue("seed", out seedObj) && seedObj is int)
                ActionCounter = (int)seedObj;  // moves start action counter around a circle

            object idObj;
            gen.Args.TryGetValue("name", out idObj);

            // find next availible ID to use
            int menuID = GetNextMenuID();

            // TraverseMenu builds the XML and stores it under menuID; the new ID is free because
            // GetNextMenuID skipped taken ones.
            TraverseMenu(menuID, gen);

            return menuID;
        }

        public override void RemoveMenu(int menuID)
        {
            // check if exists
            HashSet<int> temps;
            // BadMenuQuery always throws ArgumentException, so temps is never null in the loop
            // below.
            if (!_menuLeaves.TryGetValue(menuID, out temps))
                BadMenuQuery();

            // remove the leaves
            foreach (int leafID in temps)
            {
                // Removing leaves from _leaves frees their IDs for GetNextLeafID.
                _leaves.Remove(leafID);
                _leavesToggleable.Remove(leafID);
                _leafActions.Remove(leafID);
                _leafToSeriesID.Remove(leafID);
            }

            // remove the menu
            _menus.Remove(menuID);
            _menuLeaves.Remove(menuID);
        }

        /// <summary>
        /// Rebuilds the menu under the same menuID and throws ArgumentException if it does not
        /// exist. The leaves get fresh IDs from the current counter, which may differ from their
        /// old ones.
        /// </summary>
        public override void UpdateMenu(int menuID, MenuGenerator gen)
        {
            object a;
            gen.Args.TryGetValue("name", out a);  //kept as a placeholder if something actually needs this

            // delete old menu
            this.RemoveMenu(menuID);
            // establish new one
            TraverseMenu(menuID, gen);
        }

        private void TraverseMenu(int menuID, MenuGenerator gen)
        {
            XmlDocument root = new XmlDocument();
            HashSet<int> leafIDs = new HashSet<int>();

            // An XmlDocument holds a single root element while a menu has many top-level entries,
            // hence the wrapper; GetMenuXml leaves it out again.
            XmlElement menuNode = root.CreateElement("DummyRootMenu");
            root.AppendChild(menuNode);

            var traverser = new MenuTraverser<Pair<XmlDocument, HashSet<int>>, XmlNode>(HandleSeparator
                                                             , HandleMenuEntry
                                                             , HandleIHasChildren);
            // The leaf tables are filled during this call, before the menu itself is stored below.
            // The pair carries the document used to create nodes and the set collecting this
            // menu's leaf IDs.
            traverser.BuildMenu(gen, menuNode, new Pair<XmlDocument, HashSet<int>>(root, leafIDs));

            // store in tables
            _menus.Add(menuID, root);
            _menuLeaves.Add(menuID, leafIDs);

        }

        /// <summary>
        /// Probes upward from ActionCounter: with the counter at 5 and IDs 5 and 6 taken, it
        /// returns 7. The counter stays on the returned ID; the caller adds that ID to _leaves, so
        /// the next search moves past it. Throws once the search comes back round to its start,
        /// that is when all 10000 IDs are taken.
        /// </summary>
        private int GetNextLeafID()
        {
            int initialCounter = ActionCounter;
            while (_leaves.ContainsKey(ActionCounter))
            {
                ActionCounter++;
                if (ActionCounter == initialCounter)
                    throw new InvalidOperationException("No more availible menu leaf IDs");
            }
            return ActionCounter;
        }

        /// <summary>
        /// Counts up from the last ID returned to the first free one, so lower IDs freed by
        /// RemoveMenu are not reused: with menus 0 and 1, removing 0 and creating again gives 2.
        /// </summary>
        private int GetNextMenuID()
        {
            while (_menus.ContainsKey(_menuCounter))
                _menuCounter++;
            return _menuCounter;
        }

        private void HandleSeparator(XmlNode xmlParent, Pair<XmlDocument, HashSet<int>> args)
        {
            XmlDocument root = args.First;

            // create xml separator node
            XmlElement seperatorNode = root.CreateElement("Separator");
            xmlParent.AppendChild(seperatorNode);
        }

        /// <summary>
        /// Only MenuEntry and ALVATECChartSystemMenuEntry produce XML; any other IMenuEntry is
        /// skipped and gets no leaf ID.
        /// </summary>
        private void HandleMenuEntry(XmlNode xmlParent, IMenuEntry imenuEntry, Pair<XmlDocument, HashSet<int>> args)
        {
            XmlDocument root = args.First;

            if (imenuEntry is MenuEntry menuEntry)
            {
                // get leaf info from args
                HashSet<int> temps = args.Second;
                // Leaf IDs come from the shared counter, so they are unique across all menus, not
                // just within this one.
                int leafID = GetNextLeafID();

                // check if menu is toggleable
                if (imenuEntry.IsToggleable == ToggleType.CanToggle)
                    _leavesToggleable.Add(leafID);

                // right now we can only support strings for the seriesID, and since these menus must by default look the same, all others will default to string.Empty
                if(menuEntry.Tag is string idAsString)
                    _leafToSeriesID.Add(leafID, idAsString);

                XmlAttribute attrID = root.CreateAttribute("ID");
                attrID.Value = leafID.ToString();

                XmlAttribute attrChecked = root.CreateAttribute("Checked");
                attrChecked.Value = "1";

                // build the XML
                XmlElement newElement = root.CreateElement("MenuItem");
                // Every ampersand is doubled, e.g. "Open & Close" becomes "Open && Close", as
                // NormalizeMenuEntryText also does.
                XmlText textNode = root.CreateTextNode(imenuEntry.DisplayText.Replace("&", "&&"));
                newElement.AppendChild(textNode);
                newElement.Attributes.Append(attrID);
                // Checked="1" is written only for entries toggled on by default; otherwise the
                // attribute is absent.
                if (imenuEntry.ToggleByDefault == IsToggled.On)
                    newElement.Attributes.Append(attrChecked);

                xmlParent.AppendChild(newElement);
                temps.Add(leafID);

                // maintain look up tables
                _leaves.Add(leafID, newElement);
                // The action is keyed by the same leaf ID that was written to the ID attribute,
                // which is how OnUserMenu finds it.
                _leafActions.Add(leafID, menuEntry.ClickAction);

            }
            else if (imenuEntry is ALVATECChartSystemMenuEntry userMenuEntryObj)
            {
                // get leaf info from args
                HashSet<int> temps = args.Second;
                int leafID = GetNextLeafID();

                // check if menu is toggleable
                if (imenuEntry.IsToggleable == ToggleType.CanToggle)
                    _leavesToggleable.Add(leafID);

                XmlAttribute attrID = root.CreateAttribute("ID");
                // Here the XML ID is the entry's own string, not leafID. The allocated leafID
                // still takes a slot in _leaves until the menu is removed, but no action is
                // registered for it.
                attrID.Value = userMenuEntryObj.ID;

                XmlAttribute attrChecked = root.CreateAttribute("Checked");
                attrChecked.Value = "1";

                XmlElement newElement = root.CreateElement("MenuItem");
                XmlText textNode = root.CreateTextNode(NormalizeMenuEntryText(imenuEntry.DisplayText));
                newElement.AppendChild(textNode);
                newElement.Attributes.Append(attrID);
                if (imenuEntry.ToggleByDefault == IsToggled.On)
                    newElement.Attributes.Append(attrChecked);

                xmlParent.AppendChild(newElement);
                temps.Add(leafID);

                // maintain look up tables
                _leaves.Add(leafID, newElement);
            }
            return;
        }


        /// <summary>
        /// Returns the new SubMenu element, an XmlNode like the parent the other handlers receive,
        /// so nested entries can be appended under it. Its display text goes into a Name attribute,
        /// not a text node.
        /// </summary>
        private XmlNode HandleIHasChildren(XmlNode xmlParent, ISubMenu element, Pair<XmlDocument, HashSet<int>> args)
        {
            XmlDocument doc = args.First;
            XmlAttribute attr = doc.CreateAttribute("Name");
            attr.Value = NormalizeMenuEntryText(element.DisplayText);

            XmlElement xmlElement = doc.CreateElement("SubMenu");
            xmlElement.Attributes.Append(attr);
            xmlParent.AppendChild(xmlElement);
            return xmlElement;
        }

        private void BadMenuQuery()
        {
            throw new ArgumentException("No such menu exists");
        }

        /// <summary>
        /// Doubles each ampersand; a null menuText throws NullReferenceException.
        /// </summary>
        private static string NormalizeMenuEntryText(string menuText)
        {
            return menuText.Replace("&", "&&");
        }
    }

    /// <summary>
    /// Menu entry whose XML ID is a caller-supplied string instead of an allocated leaf ID, with no
    /// click action. The three-argument constructor makes it non-toggleable and unchecked.
    /// </summary>
    public sealed class ALVATECChartSystemMenuEntry : IMenuEntry, IMenuNode
    {
        public string MenuName { get; set; }
        public string ID { get; set; }
        public string DisplayText { get; set; }
        public ToggleType IsToggleable { get; set; }
        public IsToggled ToggleByDefault { get; set; }

        public ALVATECChartSystemMenuEntry(string menuName, string displayText, string id) : this(menuName, displayText, id, ToggleType.CannotToggle, IsToggled.Off) { }
        public ALVATECChartSystemMenuEntry(string menuName, string displayText, string id, ToggleType isToggleable, IsToggled toggleByDefault)
        {
            MenuName = menuName;
            DisplayText = displayText;
            ID = id;
            IsToggleable = isToggleable;
            ToggleByDefault = toggleByDefault;
        }
    }

}
