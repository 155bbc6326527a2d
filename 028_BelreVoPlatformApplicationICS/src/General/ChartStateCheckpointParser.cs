/*
 * Parses checkpoint XML into a tree of ObjectR nodes, each holding AttributeR records with an old
 * and a new value, and offers walks over that tree. The constructor parses at once. Object
 * elements become child nodes, and Attribute elements become records read from their NewValue and
 * OldValue children. IsEmpty reports whether every attribute still has its old value. Null, empty
 * or malformed XML leaves the root with no attributes or children.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Xml;


namespace BelreVo.Platform.Application.ICS.General
{
    public class ChartStateCheckpointParser
    {
        
        public class AttributeR
        {
            public string name { get; set; }
            public string oldValue { get; set; }
            public string newValue { get; set; }
            public void Print()
            {
                // Writes e.g. "width is changed from 1 to 2" to the console.
                Console.WriteLine(new StringBuilder(name).Append(" is changed from ").Append(oldValue).Append(" to ").Append(newValue));
            }
        }

        public class ObjectR
        {
            public List<AttributeR> Attributes { get; set; }

            public List<ObjectR> Children { get; set; }

            public string name { get; set; }

            public string type { get; set; }

            public ObjectR()
            {
                Attributes = new List<AttributeR>();
                Children = new List<ObjectR>();
            }

            public void Print()
            {
                // Prints this object's own attributes only; children are not printed.
                Console.WriteLine(new StringBuilder(name).Append(" of type: ").Append(type).Append(" contains: "));
                foreach (AttributeR attr in Attributes)
                {
                    attr.Print();
                }
            }
        }
        
        /// <summary>
        /// Raw input, read only by ParseXML.
        /// </summary>
        private string _XML { get; set;}
        /// <summary>
        /// Root of the tree, never null after construction; its name and type come from the
        /// document element.
        /// </summary>
        private ObjectR _chart;

        public ObjectR getChart()
        {
            return _chart;
        }

        /// <summary>
        /// Depth-first: each child's attributes are appended before those of that child's
        /// descendants, so for root A with child B that holds C, the order is B's then C's.
        /// </summary>
        private void addChildAttributesToList(List<AttributeR> attrList, ObjectR obj)
        {
            foreach (ObjectR child in obj.Children)
            {
                attrList.AddRange(child.Attributes);
                addChildAttributesToList(attrList, child);
            }
        }

        public IEnumerable<AttributeR> getAttributes(ObjectR obj, bool includeDecedantAttributes)
        {
            if (!includeDecedantAttributes)
            {
                // Returns the object's own list itself, not a copy.
                return obj.Attributes;
            }

            List<AttributeR> res = new List<AttributeR>();
            res.AddRange(obj.Attributes);
            addChildAttributesToList(res, obj);
            return res;
        }

        public void IterateAttributes(Action<AttributeR> action)
        {
            // Walks the whole tree from the root, descendants included.
            IterateAttributes(_chart, action);
        }

        /// <summary>
        /// Own attributes come first, then each child subtree in document order.
        /// </summary>
        public static void IterateAttributes(ObjectR obj, Action<AttributeR> action, bool iterateDecendants = true)
        {
            foreach (AttributeR attr in obj.Attributes)
            {
                action(attr);
            }

            if (iterateDecendants)
            {
                foreach (ObjectR child in obj.Children)
                {
                    IterateAttributes(child, action, iterateDecendants);
                }
            }
        }

        public void IterateObjects(Action<ObjectR> action)
        {
            // The root first, then every descendant in pre-order.
            action(_chart);
            IterateChildObjects(_chart, action);
        }

        /// <summary>
        /// Does not call action on obj itself, only on its children and, when iterateDecendants is
        /// true, on theirs.
        /// </summary>
        public static void IterateChildObjects(ObjectR obj, Action<ObjectR> action, bool iterateDecendants = true)
        {
            foreach (ObjectR child in obj.Children)
            {
                action(child);
                if (iterateDecendants)
                {
                    IterateChildObjects(child, action, iterateDecendants);
                }
            }
        }

        public bool IsEmpty()
        {
            bool res = true;
            this.IterateAttributes((AttributeR obj) => {
                // Strings compare by value. An attribute lacking one of the value elements has
                // null there, so null against "5" counts as a change while two nulls do not. A
                // tree with no attributes counts as empty.
                if (obj.newValue != obj.oldValue)
                {
                    res = false;
                }
            });
            return res;
        }

        public ChartStateCheckpointParser(string XML)
        {
            _XML = XML;
            // _chart must exist before ParseXML, which writes into it.
            _chart = new ObjectR();
            ParseXML();
        }
        
        private void addChildren(ObjectR chartObject, XmlNode element)
        {
            foreach (XmlNode node in element.ChildNodes)
            {
                ObjectR childObject = null;
                AttributeR childAttribute = null;

                // Only Object and Attribute child nodes are read; text, comments and other
                // elements are ignored. A missing name or type attribute becomes "".
                switch (node.Name)
                {
                    case "Object":
                        childObject = new ObjectR();

                        XmlAttribute name = node.Attributes["name"];
                        if (name != null)
                            childObject.name = name.Value;
                        else
                            childObject.name = "";

                        XmlAttribute type = node.Attributes["type"];
                        if (type != null)
                            childObject.type = type.Value;
                        else
                            childObject.type = "";

                        chartObject.Children.Add(childObject);
                        // Recursion nests Object elements to any depth.
                        addChildren(childObject, node);
                        break;

                    case "Attribute":
                        childAttribute = new AttributeR();
                        XmlAttribute attrName = node.Attributes["name"];
                        if (attrName != null)
                            childAttribute.name = attrName.Value;
                        else
                            childAttribute.name = "";
                        chartObject.Attributes.Add(childAttribute);
                        // If NewValue or OldValue appears more than once, the last one wins; if it
                        // is absent, the value stays null.
                        foreach (XmlNode innerNode in node.ChildNodes)
                        {
                            switch (innerNode.Name)
                            {
                                case "NewValue":
                                    childAttribute.newValue = innerNode.InnerText;
                                    break;
                                case "OldValue":
                                    childAttribute.oldValue = innerNode.InnerText;
                                    break;
                            }

                        }
                        break;
                }
            }
        }

        private void ParseXML()
        {
            // Null or empty XML leaves the root's name and type null.
            if (String.IsNullOrEmpty(_XML))
            {
                return;
            }
            XmlDocument XMLdoc = new XmlDocument();
            try
            {
                XMLdoc.LoadXml(_XML);
                XmlElement element = XMLdoc.DocumentElement;
                // GetAttribute gives "" when the attribute is missing.
                _chart.name = element.GetAttribute("name");
                _chart.type = element.GetAttribute("type");

                addChildren(_chart, element);

            }
            catch (XmlException e)
            {
                // LoadXml throws before any node is added, so after a parse error the root has no
                // children and its name and type are "".
                Core.Logging.AtlasLogger.Error("bad xml return for checkstate xml", e);
                _chart.name = "";
                _chart.type = "";
                return;
            }
        }
    }
}
