/*
 * Converts an XmlNodeList into a Queue of its XmlNode items in list order, so callers can take
 * nodes one at a time.
 */
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;

using System.Diagnostics.Contracts;
using System.Xml;

namespace BelreVo.Platform.Application.ICS.General
{
    public static class XmlDocUtils
    {
        public static Queue<XmlNode> ConvertXmlNodeListToQueueT(XmlNodeList nodes)
        {
            return new Queue<XmlNode>(nodes.OfType<XmlNode>());
        }
    }
}
