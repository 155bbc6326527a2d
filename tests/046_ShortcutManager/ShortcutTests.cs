/*
 * Loads a stored Shortcuts XML into a ShortcutCategory through ShortcutItem.FromXML, checks how
 * its flags and children are read, then saves it with ToXML under a new Shortcuts root and loads
 * it again. A nested category is flattened, so its tab becomes a direct child of the outer
 * category. A second test removes a child and checks that it is detached.
 */
using System.Linq;
using System.Xml;
using Xunit;

namespace ShortcutManager.Tests
{
    public class ShortcutTests
    {
        /// <summary>
        /// {0} fills both the tooltip and the caption, and {1} fills the icon text; the two colours
        /// are the same in every item. For example, Fields("Quotes", "QT") gives caption Quotes and
        /// icon text QT.
        /// </summary>
        private const string Item = "<BtnFGColor>16777215</BtnFGColor><BtnBGColor>13369344</BtnBGColor><Tooltip>{0}</Tooltip><IconText>{1}</IconText><Caption>{0}</Caption>";

        private static string Fields(string caption, string icon) => string.Format(Item, caption, icon);

        // A stored "Shortcuts" value: a category holding a component and, one level deeper, a tab.
        private static readonly string Stored =
            "<Shortcuts><Shortcut>" + Fields("Research", "RES") + "<OnMenu/><Type>Category</Type><Expanded/><Child>" +
            "<Shortcut>" + Fields("Quotes", "QT") + "<OnToolBar/><Type>Component</Type><ComponentName>QUOTES</ComponentName>" +
            "<HotKey>116</HotKey><Args><DisplayMode>1</DisplayMode></Args><ExtraFiles/></Shortcut>" +
            "<Shortcut>" + Fields("Inner", "IN") + "<Type>Category</Type><Child><Shortcut>" + Fields("News Tab", "NEWS") +
            "<Type>Tab</Type><TabId>{A1}</TabId><HotKey>999</HotKey></Shortcut></Child></Shortcut>" +
            "</Child></Shortcut></Shortcuts>";

        /// <summary>
        /// Takes the root's first child, which is the outermost Shortcut; the cast fails if that
        /// item is not a category.
        /// </summary>
        private static ShortcutCategory Load(string xml)
        {
            var doc = new XmlDocument();
            doc.LoadXml(xml);
            return (ShortcutCategory)ShortcutItem.FromXML(doc.DocumentElement.FirstChild);
        }

        [Fact]
        public void StoredShortcutsLoad_NestedCategoriesFlattenIntoTheirCategory_AndSaveBackTheSame()
        {
            var category = Load(Stored);

            Assert.Equal("Research", category.DisplayText);
            Assert.True(category.CategoryExpanded);
            // OnMenu and Expanded are present and OnToolBar is absent on the outer item, giving
            // the three flags asserted here.
            Assert.True(category.ShowInRightClickMenu);
            Assert.False(category.ShowInToolbar);
            // Inner is not kept; its News Tab is lifted into Research beside Quotes, and both
            // children have Research as parent and depth 2.
            Assert.Equal(2, category.Children.Count);
            var quotes = Assert.IsType<ShortcutComponent>(category.Children[0]);
            var news = Assert.IsType<ShortcutTab>(category.Children[1]);
            Assert.All(category.Children, child => { Assert.Same(category, child.Parent); Assert.Equal(2, child.Depth); });
            Assert.Equal("QUOTES", quotes.ComponentName);
            Assert.True(quotes.LaunchOutsideBelrevo);
            // The key comes back as the icon text QT with @ in front of it.
            Assert.Equal("@QT", quotes.ShortcutKey);
            Assert.Equal("{A1}", news.TabInstanceGUID);

            var doc = new XmlDocument();
            var root = doc.AppendChild(doc.CreateElement("Shortcuts"));
            root.AppendChild(category.ToXML(doc));
            var reloaded = Load(doc.OuterXml);

            Assert.Equal(new[] { "Quotes", "News Tab" }, reloaded.Children.Select(c => c.DisplayText));
            // Hot keys are saved as virtual-key codes: F5 stays 116, a code outside F1 to F12 is saved as none.
            Assert.Equal(new[] { "116", "-1" }, doc.SelectNodes("//Shortcut[Type!='Category']/HotKey").Cast<XmlNode>().Select(n => n.InnerText));
            Assert.Equal("1", doc.SelectSingleNode("//Shortcut[Type='Component']/Args/DisplayMode").InnerText);
            Assert.Equal("{A1}", ((ShortcutTab)reloaded.Children[1]).TabInstanceGUID);
        }

        [Fact]
        public void RemovingAChildFromItsCategoryDetachesIt()
        {
            var category = Load(Stored);
            var quotes = category.Children[0];

            // Removal clears the child's Parent, and its Depth drops to 1, the depth of a
            // top-level item.
            category.Remove(quotes);

            Assert.Single(category.Children);
            Assert.Null(quotes.Parent);
            Assert.Equal(1, quotes.Depth);
        }
    }
}
