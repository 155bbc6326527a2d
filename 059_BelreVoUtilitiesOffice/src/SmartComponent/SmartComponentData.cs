/*
 * Reads smart-component metadata that is stored in PowerPoint shape tags, through the injected
 * tagger. Each query builds a ShapeRef from the shape id and its parent slide id, fetches one
 * named tag value and interprets it as XML, a float width, or a presence check. Failures are
 * mostly turned into null, false or a zero width instead of propagating.
 */
using System.Xml;
using System.Xml.Linq;
using DMInterfaces.Pitchbook.Models.PrimitivesApi;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using BelreVo.Utilities.Office.PowerPoint;
using BelreVo.Utilities.Office.PowerPoint.Exceptions;
using Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.Utilities.Office.SmartComponent
{
    public class SmartComponentData : ISmartComponentData
    {
        private readonly IShapeTagger _tagger;

        public SmartComponentData(IShapeTagger tagger)
        {
            _tagger = tagger;
        }

        private static ShapeRef GetShapeRef(Shape shape)
        {
            // The shape's Parent is read as a slide through its SlideID; the middle ShapeRef
            // argument is always passed as null here.
            return new ShapeRef(shape.Id.ToString(), null, shape.Parent.SlideID.ToString());
        }

        public string TitleShapeId(Shape shape)
        {
            try
            {
                // The SMARTCOMPTAG value must parse as one XML element; its TitleShapeID attribute
                // is returned if present, otherwise null.
                var element = XElement.Parse(_tagger.GetTagValue(GetShapeRef(shape), "SMARTCOMPTAG"));
                var attribute = element.Attribute("TitleShapeID");

                return attribute?.Value;
            }
            catch (XmlException e)
            {
                OfficeLogger.Error("Error parsing XML of smart component tag.", e);
                return null;
            }
            catch
            {
                // Any other failure, such as the tagger throwing for a missing tag, also yields
                // null but is not logged.
                return null;
            }
        }

        public bool IsSmartComponentContentShape(Shape shape)
        {
            // This tests only that the tag exists, not that its value parses as XML.
            return shape.HasTag("SMARTCOMPTAG");
        }

        public bool RefersToTitle(Shape shape, string shapeId)
        {
            // Because TitleShapeId returns null on any failure, a null shapeId matches every shape
            // whose title id cannot be read.
            return shapeId == TitleShapeId(shape);
        }

        public bool TryGetWidth(Shape shape, out float width)
        {
            try
            {
                // float.TryParse uses the current culture; for example "120.5" gives 120.5, while
                // text that does not parse gives false with width 0.
                if (float.TryParse(_tagger.GetTagValue(GetShapeRef(shape), "DMSHAPEWIDTH"),
                    out width))
                {
                    return true;
                }
                width = 0f;
                return false;
            }
            catch (PowerPointTagNotFoundException)
            {
                width = 0f;
                return false;
            }
        }

        public bool IsSmartComponentWithAdditionalData(Shape shape, string dataName)
        {
            try
            {
                var shapeRef = GetShapeRef(shape);
                var smartComponentTag = _tagger.GetTagValue(shapeRef, "SMARTCOMPTAG");
                var dataTag = _tagger.GetTagValue(shapeRef, dataName);
                // Both tags must be present and non-empty; if either is missing, the tagger throws
                // and the method returns false.
                return !string.IsNullOrEmpty(smartComponentTag) && !string.IsNullOrEmpty(dataTag);
            }
            catch (PowerPointTagNotFoundException)
            {
                return false;
            }
        }
    }
}
