/*
 * Removes or rewrites elements of a menu XML document according to registered prune rules. Rules
 * are applied in the order they were added. For each rule, the elements matched by its XPath are
 * evaluated one at a time and removed only when the combined result is Prune. Evaluation also
 * changes elements that stay: it strips the node-logic attribute and any attribute marked for
 * removal, and rewrites attributes when a rule answers Change. The returned document is the same
 * instance, modified in place.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using System.Xml.XPath;

namespace BelreVo.Office.MenuResource
{
    public class Pruner
    {
        /// <summary>
        /// Names of every attribute that some registered rule evaluates; the or-combination looks
        /// only at these.
        /// </summary>
        private readonly HashSet<string> _validAttrs;
        private readonly List<PruneInfo> _pruneInfos;

        public Pruner()
        {
            _validAttrs = new HashSet<string>();
            _pruneInfos = new List<PruneInfo>();
        }

        public void AddPruneInfo(PruneInfo pruneInfo)
        {
            _pruneInfos.Add(pruneInfo);
            if (pruneInfo.AttrToEval != null)
            {
                _validAttrs.Add(pruneInfo.AttrToEval.AttrName);
            }
        }

        public XDocument PruneXml(XDocument xml, PruneArgs pruneArgs)
        {
            foreach (PruneInfo pruneInfo in _pruneInfos)
            {
                xml.XPathSelectElements(pruneInfo.XPath).Where(
                    node => ShouldPrune(node, pruneInfo, pruneArgs)).Remove();
            }
            return xml;
        }

        private bool ShouldPrune(XElement node, PruneInfo pruneInfo, PruneArgs pruneArgs)
        {
            // A node without the logic attribute, or with the value "and", is judged by the
            // current rule alone. Any other value switches to the or-combination over all of the
            // node's rule attributes. The attribute is removed in both cases so it does not reach
            // the output.
            XAttribute nodeAttr = node.Attribute(Attribute.NodeLogic.AttrName);
            if (nodeAttr == null || nodeAttr.Value == "and")
            {
                nodeAttr?.Remove();
                return ShouldPruneAnd(node, pruneInfo, pruneArgs) ==  Prune.PruneResult.Prune;
            }

            nodeAttr.Remove();
            return ShouldPruneOr(node, pruneInfo, pruneArgs) == Prune.PruneResult.Prune;
        }

        private Prune.PruneResult ShouldPruneAnd(XElement node, PruneInfo pruneInfo, PruneArgs pruneArgs)
        {
            // The rule gets the value of the attribute it evaluates, or null if the rule names
            // none or the node lacks it.
            XAttribute attr = pruneInfo.AttrToEval == null ? null : node.Attribute(pruneInfo.AttrToEval.AttrName);
            Prune logic = Prune.PruneFactory(pruneInfo, attr == null ? null : attr.Value);
            Prune.PruneResult result = logic.PruneElement(pruneArgs);

            // remove redundant attrubute if specified
            if (pruneInfo.AttrToRemove != null)
            {
                node.Attribute(pruneInfo.AttrToRemove.AttrName).Remove();
            }

            // For Change, each listed attribute is recomputed from its current value;
            // SetAttributeValue with a null result deletes the attribute.
            if(result == Prune.PruneResult.Change)
            {
                foreach(var attrMayModify in pruneInfo.AttrsMayModify)
                {
                    var nodeAttr = node.Attribute(attrMayModify.AttrName);
                    var newValue = logic.GetNewValue(pruneArgs, attrMayModify, nodeAttr == null ? null : nodeAttr.Value);
                    node.SetAttributeValue(attrMayModify.AttrName, newValue);
                }
            }

            return result;
        }

        /// <summary>
        /// Starts from Prune and lets any Keep win, so the node goes only if no evaluated attribute
        /// keeps it; Change neither keeps nor prunes. Example: Prune and Keep give Keep, while
        /// Prune and Ignore give Prune. If every evaluated attribute answers Ignore, or none is a
        /// rule attribute, the result is Ignore and the node stays.
        /// </summary>
        private Prune.PruneResult ShouldPruneOr(XElement node, PruneInfo pruneInfo, PruneArgs pruneArgs)
        {
            var attrs = new LinkedList<XAttribute>(node.Attributes());
            Prune.PruneResult result = Prune.PruneResult.Prune;
            var hasOnlyIgnorableAttrs = true;
            foreach (XAttribute attr in attrs)
            {
                if (!_validAttrs.Contains(attr.Name.LocalName))
                {
                    continue;
                }

                // Each attribute gets its own rule, built from its name, in place of the rule
                // whose XPath selected the node.
                PruneInfo newPruneInfo = PruneInfo.PruneInfoFactory(attr.Name.LocalName);
                var singleResult = ShouldPruneAnd(node, newPruneInfo, pruneArgs);
                if (singleResult != Prune.PruneResult.Ignore)
                {
                    hasOnlyIgnorableAttrs = false;
                }
                if (singleResult == Prune.PruneResult.Keep)
                {
                    result = Prune.PruneResult.Keep;
                }
            }
            
            if (!hasOnlyIgnorableAttrs)
                return result;

            return Prune.PruneResult.Ignore;
        }
    }
}
