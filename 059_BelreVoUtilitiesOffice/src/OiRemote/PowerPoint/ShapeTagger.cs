/*
 * Reads, writes and removes string tags on shapes in the active presentation, and rewrites the XML
 * held in those tags when a component is switched to a preslinked shape. Every operation first
 * resolves a ShapeRef through GetShape, which finds the slide and then the shape by parsed ids and
 * throws a specific not-found exception at each failing step. AddTagsToPreslinkedComponentAndTitle
 * runs AddTagsToPreslinkedShape for the title and then for the component. That method removes the
 * old linking tags, merges attributes into Main, and then either re-tags the shape or replaces it
 * with a formatted text box whose ref it returns.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.Xml.Linq;

using DMInterfaces.Pitchbook.Models.PrimitivesApi;

using BelreVo.Utilities.Office.OiRemote.Interfaces;
using BelreVo.Utilities.Office.PowerPoint;
using BelreVo.Utilities.Office.PowerPoint.Exceptions;
using PowerPointNoActivePresentationException = BelreVo.Utilities.Office.PowerPoint.Exceptions.PowerPointNoActivePresentationException;
using BelreVo.Utilities.Office.PowerPoint.Interfaces;

using Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.Utilities.Office.OiRemote.PowerPoint
{
    /// <inheritdoc />
    public class ShapeTagger : IShapeTagger
    {
        /// <summary>
        /// Only ActivePresentation is read from it, and it is read afresh on each lookup, so the
        /// tagger acts on whichever presentation is active at call time.
        /// </summary>
        private readonly Application _pptApplication;
        /// <summary>
        /// Both selectors can be injected; the single-argument constructor supplies the default
        /// implementations.
        /// </summary>
        private readonly IPowerPointShapeSelector _shapeSelector;
        private readonly IPowerPointSlideSelector _slideSelector;

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="pptApplication">Power Point Application to interact with.</param>
        public ShapeTagger(Application pptApplication)
            : this(pptApplication, new PowerPointShapeSelector(), new PowerPointSlideSelector())
        {
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="pptApplication">Power Point Application to interact with.</param>
        /// <param name="shapeSelector">An instance of an IPowerPointShapeSelector.</param>
        /// <param name="slideSelector">An instance of an IPowerPointSlideSelector.</param>
        public ShapeTagger(Application pptApplication, IPowerPointShapeSelector shapeSelector, IPowerPointSlideSelector slideSelector)
        {
            _pptApplication = pptApplication;
            _shapeSelector = shapeSelector;
            _slideSelector = slideSelector;
        }

        /// <inheritdoc />
        public void AddShapeTags(ShapeRef shapeRef, IReadOnlyDictionary<string, string> tags)
        {
            // The shape is resolved outside the try, so lookup failures surface as their own
            // exceptions rather than as PowerPointAddTagFailedException.
            var shape = GetShape(shapeRef);

            try
            {
                foreach (var tag in tags)
                {
                    // Tags added before a failing one stay on the shape.
                    shape.Tags.Add(tag.Key, tag.Value);
                }
            }
            catch (Exception e)
            {
                throw new PowerPointAddTagFailedException("Error adding tags to shape", e);
            }
        }

        /// <summary>
        /// The checks run in a fixed order. The slide lookup by raw id comes first, so an unknown
        /// slide is reported even when the shape id is missing. Only after that is a missing shape
        /// id rejected, and then a missing slide id.
        /// </summary>
        private Shape GetShape(ShapeRef shapeRef)
        {
            Presentation activePresentation = null;
            try
            {
                // Reading ActivePresentation throws when no presentation is open, so any exception
                // here becomes PowerPointNoActivePresentationException.
                activePresentation = _pptApplication.ActivePresentation;
            }
            catch (Exception)
            {
                throw new PowerPointNoActivePresentationException();
            }

            var targetSlide = _slideSelector.FindSlideById(activePresentation, shapeRef.SlideId);

            // ParseOrNull gives null for ids that cannot be parsed; the not-found exceptions below
            // then carry a null id.
            var slideId = PowerPointId.ParseOrNull(shapeRef.SlideId);
            var shapeId = PowerPointId.ParseOrNull(shapeRef.Id);

            if (targetSlide == null)
            {
                throw new PowerPointSlideNotFoundException(slideId);
            }

            if (!shapeId.HasValue)
            {
                throw new PowerPointShapeNotFoundException(null, shapeRef.Name);
            }

            if (!slideId.HasValue)
            {
                throw new PowerPointSlideNotFoundException(null);
            }

            var shape = _shapeSelector.GetShapeByID(activePresentation, shapeId.Value, slideId.Value, false);
            if (shape == null)
            {
                throw new PowerPointShapeNotFoundException(shapeId, shapeRef.Name);
            }

            return shape;
        }

        /// <inheritdoc />
        public string GetTagValue(ShapeRef shapeRef, string tagName)
        {
            var shape = GetShape(shapeRef);

            var tagValue = shape.Tags[tagName];

            // An empty value counts as a missing tag, so a tag stored with an empty value also
            // raises PowerPointTagNotFoundException.
            if (tagValue == "")
            {
                throw new PowerPointTagNotFoundException(tagName, null);
            }

            return tagValue;
        }

        /// <summary>
        /// Merges attributes into the first element named Main, at any depth in document order, and
        /// returns the whole document re-serialised. Only the root attributes of
        /// newAttributesXmlTag are used; its element name and children are ignored. Example: Main
        /// A="1" B="2", new &lt;X A="9" C="3"/&gt; and removal of ["B"] give Main A="9" C="3".
        /// Removal runs after the merge, so a name found in both lists ends up removed.
        /// </summary>
        public static string UpdatePresLinkTagMainAttributes(string xmlTag, string newAttributesXmlTag, string[] attributesToRemove)
        {
            XDocument xmlDocument = null;
            XElement newAttributesElement = null;

            try
            {
                // Parse errors are replaced by InvalidOperationException, and the original
                // exception is not attached.
                xmlDocument = XDocument.Parse(xmlTag);
            }
            catch (Exception)
            {
                throw new InvalidOperationException("Invalid xmlTag XML.");
            }

            try
            {
                newAttributesElement = XElement.Parse(newAttributesXmlTag);
            }
            catch (Exception)
            {
                throw new InvalidOperationException("Invalid new attributes XML.");
            }

            var mainElement = xmlDocument.Descendants("Main").FirstOrDefault();
            if (mainElement == null)
            {
                throw new InvalidOperationException("No Main element found in the XML tag.");
            }

            // Update or add attributes from newAttributesElement
            foreach (var attribute in newAttributesElement.Attributes())
            {
                mainElement.SetAttributeValue(attribute.Name, attribute.Value);
            }

            // Remove specified attributes from attributesToRemove
            foreach (var attributeName in attributesToRemove)
            {
                // SetAttributeValue with a null value deletes the attribute, and does nothing if
                // the attribute is absent.
                mainElement.SetAttributeValue(attributeName, null);
            }

            return xmlDocument.ToString();
        }

        /// <inheritdoc />
        public Dictionary<string, string> GetShapeTags(ShapeRef shapeRef)
        {
            var tags = GetShape(shapeRef).Tags;

            var result = new Dictionary<string, string>();
            // PowerPoint tag indices run from 1 to Count; if a name repeats, the later value wins.
            for (var i = 1; i <= tags.Count; i++) // Tag.Name and Tag.Value are 1 index based.
            {
                var name = tags.Name(i);
                var value = tags.Value(i);

                result[name] = value;
            }

            return result;
        }

        /// <inheritdoc />
        public bool IsTextTag(string xmlTag)
        {
            try
            {
                // Any element in the tree with a non-empty Text attribute makes this a text tag;
                // malformed XML becomes InvalidOperationException.
                var root = XElement.Parse(xmlTag);
                return HasTextAttribute(root);
            }
            catch (XmlException)
            {
                throw new InvalidOperationException("Invalid XML tag format.");
            }
        }

        private bool HasTextAttribute(XElement element)
        {
            // An attribute that is present but empty counts the same as no attribute. The search
            // recurses through all descendants and stops at the first match.
            if (!string.IsNullOrEmpty(element.Attribute("Text")?.Value))
            {
                return true;
            }

            return element.Elements().Any(HasTextAttribute);
        }

        /// <inheritdoc />
        public Shape[] AddTagsToPreslinkedComponentAndTitle(ShapeRef shapeRef, string selectedComponentName)
        {
            // The title is processed before the component because processing may replace the title
            // with a new text box. The title's new id must then be written into the component's
            // SMARTCOMPTAG before the component is processed.
            var selectedShape = GetShape(shapeRef);
            var selectedShapeTags = GetShapeTags(shapeRef);

            // Widths are stored as text through float.ToString, so their format follows the
            // current culture.
            float preslinkedComponentWidth = selectedShape.Width; // The width of the selected component.
            selectedShapeTags["DMSHAPEWIDTH"] = preslinkedComponentWidth.ToString();

            var preslinkedTitleId = string.Empty;
            // Throws KeyNotFoundException when the shape has no SMARTCOMPTAG tag; this happens
            // before the TitleShapeID check.
            var titleAttribute = XElement.Parse(selectedShapeTags["SMARTCOMPTAG"]).Attribute("TitleShapeID");
            if (titleAttribute != null)
            {
                preslinkedTitleId = titleAttribute.Value;
            }
            else
            {
                throw new InvalidOperationException("Title shape ID not found.");
            }

            // The title is taken to be on the same slide as the component; the empty name only
            // shows up in shape-not-found errors.
            var preslinkedTitleRef = new ShapeRef(
                preslinkedTitleId,
                string.Empty,
                shapeRef.SlideId);

            float preslinkedTitleWidth = GetShape(preslinkedTitleRef).Width; // The width of the title component.
            var preslinkedTitleTags = GetShapeTags(preslinkedTitleRef);

            preslinkedTitleTags["DMSHAPEWIDTH"] = preslinkedTitleWidth.ToString();

            var titleShapeRef = AddTagsToPreslinkedShape(
                preslinkedTitleRef,
                selectedComponentName,
                preslinkedTitleTags);

            // update title id in selected component tag, add to dictionary
            var componentTag = XElement.Parse(selectedShapeTags["SMARTCOMPTAG"]);
            // The updated TitleShapeID goes back into selectedShapeTags, so it is written when the
            // component is tagged below.
            componentTag.SetAttributeValue("TitleShapeID", titleShapeRef.Id);
            selectedShapeTags["SMARTCOMPTAG"] = componentTag.ToString();

            var componentShapeRef = AddTagsToPreslinkedShape(shapeRef, selectedComponentName, selectedShapeTags);

            // Both shapes are fetched again through the returned refs. For a text component, the
            // ref points at the replacement text box, not at the original shape.
            var componentShape = GetShape(componentShapeRef);
            var titleShape = GetShape(titleShapeRef);

            return new[] { componentShape, titleShape };
        }

        /// <inheritdoc />
        public ShapeRef AddTagsToPreslinkedShape(ShapeRef shapeRef, string selectedComponent, Dictionary<string, string> selectedShapeTags)
        {
            // selectedComponent is a key in selectedShapeTags whose value is XML; the attributes
            // of that XML's root are merged into the Main element of the existing linking tag.
            var selectedShape = GetShape(shapeRef);

            // Extracting and XML transforming the selected component's preslinkingTags.
            var preslinkingTag = GetPresLinkingTag(selectedShapeTags); // Either "DMSOFTTAG" or "DMTEXTLINKS".
            var preslinkingTxt = selectedShapeTags[preslinkingTag];

            // Both checks parse XML and throw InvalidOperationException on malformed tags; a
            // missing key throws KeyNotFoundException.
            bool selectedHasTextTag = IsTextTag(preslinkingTxt);

            var selectedTag = selectedShapeTags[selectedComponent];
            bool selectedIsTextTag = IsTextTag(selectedTag);

            if (selectedHasTextTag)
            {
                // When the existing linking tag already carries text, its SrcLMs wrappers are
                // unwrapped and their children move up a level. In the text branch,
                // InsertNewParentForElement finds Main only as a direct child of Data.
                preslinkingTxt = XmlTransformer.RemoveElementsByNameAndPreserveChildren(preslinkingTxt, "SrcLMs");
            }

            // Update the new preslinked shape's preslinking tag.
            var newPreslinkingTag = UpdatePresLinkTagMainAttributes(preslinkingTxt, selectedTag, Array.Empty<string>());

            // The old linking tags are removed from both the shape and the dictionary before the
            // branch writes the dictionary back, so only the rebuilt linking tag is stored.
            RemoveTagsAndOptionalFlexibleTags(shapeRef, selectedShapeTags, preslinkingTag);

            if (selectedIsTextTag)
            {
                // The shape's current text is read only when the existing linking tag had text;
                // otherwise a fixed ellipsis string is used as the text.
                var textOnSelectedShape = selectedHasTextTag ?
                    selectedShape.TextFrame.TextRange.Text :
                    "…";
                return HandleTextComponent(selectedShape, selectedShapeTags, newPreslinkingTag, textOnSelectedShape);
            }
            else
            {
                // The original ref stays valid here because the shape is re-tagged in place.
                HandleNonTextComponent(shapeRef, selectedShapeTags, newPreslinkingTag);
                return shapeRef;
            }
        }

        /// <inheritdoc />
        public void RemoveTagsAndOptionalFlexibleTags(ShapeRef shapeRef, Dictionary<string, string> selectedShapeTags, string preslinkingTagName)
        {
            // The key must also leave the dictionary: callers later write the whole dictionary
            // onto a shape, and a leftover key would restore the tag just deleted.
            selectedShapeTags.Remove(preslinkingTagName);
            // Each RemoveShapeTags call resolves the shape again through GetShape.
            this.RemoveShapeTags(shapeRef, new[] { preslinkingTagName });

            if (selectedShapeTags.ContainsKey("DMTEXTLINKSFLEXIBLE"))
            {
                selectedShapeTags.Remove("DMTEXTLINKSFLEXIBLE");
                this.RemoveShapeTags(shapeRef, new[] { "DMTEXTLINKSFLEXIBLE" });
            }

            if (selectedShapeTags.ContainsKey("DMSOFTTAGFLEXIBLE"))
            {
                selectedShapeTags.Remove("DMSOFTTAGFLEXIBLE");
                this.RemoveShapeTags(shapeRef, new[] { "DMSOFTTAGFLEXIBLE" });
            }
        }

        /// <inheritdoc />
        public string GetPresLinkingTag(Dictionary<string, string> selectedShapeTags)
        {
            // DMSOFTTAG is checked first, so it wins when both tags are present.
            if (selectedShapeTags.TryGetValue("DMSOFTTAG", out _))
            {
                return "DMSOFTTAG";
            }

            if (selectedShapeTags.TryGetValue("DMTEXTLINKS", out _))
            {
                return "DMTEXTLINKS";
            }

            throw new InvalidOperationException("Pres linking tag not found on selected component.");
        }

        private ShapeRef HandleTextComponent(Shape selectedShape,
            Dictionary<string, string> selectedShapeTags,
            string newPreslinkingTag,
            string textOnSelectedShape)
        {
            // Only Text attributes that already hold a non-empty value are overwritten; no new
            // ones are added.
            newPreslinkingTag = XmlTransformer.DeepUpdateAttributeInXml(newPreslinkingTag, textOnSelectedShape, "Text");

            // Add the new formatted textbox under the newly selected component.
            var textBox = FormattedTextBoxInserter.ReplaceWithTextBox(selectedShape, selectedShapeTags["SMARTCOMPFORM"], textOnSelectedShape);

            // Add tags to the new formatted textbox under the newly selected component.
            selectedShapeTags["DMTEXTLINKS"] = XmlTransformer.InsertNewParentForElement(newPreslinkingTag, "SrcLMs", "Main");
            // The new text box gets all remaining tags plus a DMTEXTLINKS value in which Main is
            // wrapped in a new SrcLMs element under Data. This happens even if the shape was
            // linked through DMSOFTTAG before.
            AddShapeTags(textBox, selectedShapeTags);
            return textBox;
        }

        private void HandleNonTextComponent(ShapeRef shapeRef, Dictionary<string, string> selectedShapeTags, string newPreslinkingTag)
        {
            // The value is written under DMSOFTTAG, whatever linking tag name the shape had
            // before.
            selectedShapeTags["DMSOFTTAG"] = newPreslinkingTag;
            AddShapeTags(shapeRef, selectedShapeTags);
        }

        /// <inheritdoc />
        public void RemoveShapeTags(ShapeRef shapeRef, string[] tagNames)
        {
            var shape = GetShape(shapeRef);

            foreach (var tagName in tagNames)
            {
                try
                {
                    // Tags are deleted one at a time; a failure stops the loop, and tags deleted
                    // earlier stay deleted.
                    shape.Tags.Delete(tagName);
                }
                catch (Exception e)
                {
                    throw new InvalidOperationException($"Error removing tag '{tagName}' from shape.", e);
                }
            }
        }
    }
}
