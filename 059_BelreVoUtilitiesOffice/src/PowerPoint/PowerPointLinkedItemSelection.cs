using System;
using System.Collections.Generic;
using System.Diagnostics;
using Microsoft.Office.Interop.PowerPoint;
using BelreVo.Utilities.Office.PowerPoint.Interfaces;
using Shape = Microsoft.Office.Interop.PowerPoint.Shape;

namespace BelreVo.Utilities.Office.PowerPoint
{
    /// <summary>
    /// This class represents a linked item selection that has been made 
    /// by the background VSTO add-in event observer listening for 
    /// selection changed events from PowerPoint.
    /// </summary>
    public class PowerPointLinkedItemSelection : IActiveObjectSelection, ILinkedItemInfo
    {
        /// <summary>
        /// The tag key that defines linked text.
        /// </summary>
        public const string dmTagPPTTextLinks = "DMTextLinks";

        /// <summary>
        /// The tag key that defines a linked text hyperlink.
        /// </summary>
        public const string dmTagPPTTextLinksFlexible = "DMTextLinksFlexible";

        /// <summary>
        /// The tag key that defines the linked source.
        /// </summary>
        public const string dmTagPPTSource = "DMSoftTag";

        /// <summary>
        /// The tag key that defines a linked source hyperlink.
        /// </summary>
        public const string dmTagPPTSourceFlexible = "DMSoftTagFlexible";

        #region Private Members

        /// <summary>
        /// Every field below is filled in once by the constructor; if any step there throws, the
        /// later fields keep their default values (null or 0), except the type info, which is Invalid.
        /// </summary>
        private readonly IPowerPointLinkedItem _linkedItem;

        // Cache values to deal with the damaged state of selection after release mode OLE operations.
        private readonly string _name;
        /// <summary>
        /// The slide is held so that a highlight can be drawn on it even when the shape's Parent
        /// can no longer be read.
        /// </summary>
        private readonly Slide _slide;
        private readonly int _slideIndex;
        private PowerPointHighlighter _highlighter;
        private readonly Shape _shape;
        private readonly long _id;
        private readonly LinkedItemTypeInfo _typeInfo;

        #endregion

        #region Constructor

        /// <summary>
        /// Initializes a new instance of the <see cref="PowerPointLinkedItemSelection"/> class.
        /// </summary>
        /// <param name="pptApplication"> The PowerPoint application.</param>
        /// <param name="linkedItem">The linked item.</param>
        public PowerPointLinkedItemSelection(PowerPointApplication pptApplication, IPowerPointLinkedItem linkedItem)
        {
            // The steps run in order and share one try block, so a failure part-way sets
            // _typeInfo to Invalid, and members that read it (DescriptiveName, LinkedItemType,
            // Highlight) will then report the selection as invalid.
            try
            {
                _linkedItem = linkedItem;
                _shape = _linkedItem.GetShape();
                _name = _shape.Name;
                // This must run after _shape is set, because it falls back to the top slide when
                // reading the shape's Parent fails.
                _slide = GetSlidefromShape(_shape, pptApplication);
                _slideIndex = _slide.SlideIndex;
                _id = _shape.Id;
                // Detecting the type once here keeps DescriptiveName and Highlight consistent,
                // even after the shape's COM object has been released.
                _typeInfo = GetLinkedItemTypeinfo(_shape);
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
                _typeInfo = new LinkedItemTypeInfo(LinkedItemCategory.Invalid, Properties.Resources.LinkedInvalid);
            }
        }

        #region IPowerPointLinkedItemSelection Members

        /// <summary>
        /// Gets the linked item.
        /// </summary>
        public IPowerPointLinkedItem GetLinkedItem => _linkedItem;

        /// <summary>
        /// Returns the text range that was selected.
        /// </summary>
        public TextRange GetTextRange => _linkedItem.GetLinkedTextRange();

        /// <summary>
        /// Gets a value indicating whether this instance is selected.
        /// </summary>
        public bool IsSelected => _linkedItem.IsSelected();

        /// <summary>
        /// Gets the descriptive name of the selected type.
        /// </summary>
        public string DescriptiveName => _typeInfo.Name;

        /// <summary>
        /// Gets the linked item type being checked.
        /// </summary>
        public LinkedItemCategory LinkedItemType => _typeInfo.Type;

        /// <summary>
        /// Gets the id.
        /// </summary>
        public long Id => _id;

        /// <summary>
        /// Returns the PowerPoint slide containing the LinkedItemSelection.
        /// </summary>
        public Slide GetSlide => _slide;

        #endregion

        #endregion
        /// <summary>
        /// Check if shape has been released on a subsiquent operation
        /// to the shape we were holding.
        /// </summary>
        /// <returns></returns>
        [DebuggerStepThrough]
        public bool IsShapeInBadState()
        {
            // Reading Parent is used only as a probe: when the wrapped COM object has already been
            // released, that access throws.
            bool invalid = false;
            try
            {
                var parent = _shape.Parent;
            }
            catch (Exception)
            {
                //RCW should have been released by another operation.
                invalid = true;
            }

            return invalid;
        }

        /// <summary>
        /// Select the linked item.
        /// This does not select the shape, but alters the VSTO add-ins internal state.
        /// The shape will be navigated to and selected after the next regularly scheduled
        /// css call to the VSTO add-in.
        /// </summary>
        public void SelectShape()
        {
            try
            {
                _linkedItem.SelectIt();
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
        }

        /// <summary>
        /// Gets the linked item selections for the shape.
        /// </summary>
        /// <returns></returns>
        public static List<PowerPointLinkedItemSelection> GetLinkedItemSelections(Shape shape, PowerPointApplication pptApplication, ILinkedItemProvider DMPresLink)
        {
            var output = new List<PowerPointLinkedItemSelection>();
            try
            {
                // The 'as' cast yields null for any other collection type, and that case is
                // handled the same way as having no links.
                var linkedItems = DMPresLink.GetLinkedItems(shape) as List<IPowerPointLinkedItem>;
                if (linkedItems == null || linkedItems.Count == 0)
                {
                    return output;
                }

                // Linked text can hold several links in one shape, so each gets its own selection;
                // a linked source shape yields only its first item.
                if (IsTaggedAsLinkedText(shape))
                {
                    foreach (var linkedItem in linkedItems)
                    {
                        output.Add(new PowerPointLinkedItemSelection(pptApplication,linkedItem));
                    }
                }
                else
                {
                    // A shape that carries neither kind of tag yields an empty list, even when the
                    // provider returned items for it.
                    if (IsTaggedAsLinkedShape(shape))
                    {
                        output.Add(new PowerPointLinkedItemSelection(pptApplication,linkedItems[0]));
                    }
                }

            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
            return output;
        }
        /// <summary>
        /// Attempt to get the shape parent slide.
        /// </summary>
        /// <param name="shape"></param>
        /// <param name="pptApplication"></param>
        /// <returns></returns>
        private Slide GetSlidefromShape(Shape shape, PowerPointApplication pptApplication)
        {
            try
            {
                // When Parent is not a Slide (for example, a shape on a master or layout), this
                // returns null rather than falling back.
                return shape.Parent as Slide; 
            }
            catch (Exception)
            {
                OfficeLogger.Debug("Failed to access the shape\'s parent property directly possibly due to shape not being released properly after deletion.");
                // The fallback may point to a different slide from the one that holds the shape;
                // it is used only so that the selection still has a slide.
                return pptApplication.ActivePresentation.Slides[pptApplication.TopSlide];
            }
        }
        /// <summary>
        /// Check whether shape is marked as a linked item source or link.
        /// </summary>
        /// <returns></returns>
        public static bool IsTaggedAsLinkedItem(Shape shape)
        {
            return IsTaggedAsLinkedText(shape) || IsTaggedAsLinkedShape(shape);
        }

        /// <summary>
        /// Checks if the shape is marked as linked text.
        /// </summary>
        /// <returns></returns>
        public static bool IsTaggedAsLinkedText(Shape shape)
        {
            // Either tag marks linked text; for a shape carrying both text and source tags, the
            // text check is done first by callers.
            return shape.HasTag(PowerPointLinkedItemSelection.dmTagPPTTextLinks) || shape.HasTag(PowerPointLinkedItemSelection.dmTagPPTTextLinksFlexible);
        }

        /// <summary>
        /// Checks if the shape is a linked item source.
        /// </summary>
        /// <returns></returns>
        public static bool IsTaggedAsLinkedShape(Shape shape)
        {
            return shape.HasTag(PowerPointLinkedItemSelection.dmTagPPTSource) || shape.HasTag(PowerPointLinkedItemSelection.dmTagPPTSourceFlexible);
        }

        /// <summary>
        /// Format the name type string.
        /// </summary>
        /// <returns></returns>
        private static string GetFormattedDescriptiveName(string typename)
        {
            return Properties.Resources.LinkPrefix + " " + typename;
        }

        /// <summary>
        /// Gets the type of the linked item.
        /// </summary>        
        public static LinkedItemTypeInfo GetLinkedItemTypeinfo(object shapeObject)
        {
            try
            {
                if (shapeObject == null)
                {
                    // A null object maps to Invalid, but an object of the wrong type returns null
                    // further down, so callers must handle both results.
                    return new LinkedItemTypeInfo(LinkedItemCategory.Invalid, Properties.Resources.LinkedInvalid);
                }

                var shape = shapeObject as Shape;
                if (shape == null)
                {
                    OfficeLogger.Error("Object passed in failed to be cast to Shape type.");
                    return null;
                }

                // Text links are checked before ProgID, so a tagged OLE shape is reported as text.
                if (IsTaggedAsLinkedText(shape))
                {
                    return new LinkedItemTypeInfo(LinkedItemCategory.TextLink, GetFormattedDescriptiveName(Properties.Resources.LinkedTextLink));
                }

                // A ProgID exists only for OLE objects; for any other shape the lookup throws, and
                // TryGetProgId turns that into null.
                var progId = TryGetProgId(shape);
                if (!string.IsNullOrEmpty(progId))
                {
                    // Contains is used instead of equality so that versioned ProgIDs still match,
                    // for example "Excel.Sheet.12" matches "Excel.Sheet".
                    if (progId.Contains("Excel.Sheet"))
                    {
                        return new LinkedItemTypeInfo(LinkedItemCategory.ExcelSheet, GetFormattedDescriptiveName(Properties.Resources.LinkedExcelSheet));
                    }

                    if (progId.Contains("Excel.Chart"))
                    {
                        return new LinkedItemTypeInfo(LinkedItemCategory.ExcelChart, GetFormattedDescriptiveName(Properties.Resources.LinkedExcelChart));
                    }

                    if (progId.Contains("MSGraph.Chart"))
                    {
                        return new LinkedItemTypeInfo(LinkedItemCategory.MsGraphChart, GetFormattedDescriptiveName(Properties.Resources.LinkedMsGraph));

                    }

                    if (progId.Contains("Word.Document"))
                    {
                        return new LinkedItemTypeInfo(LinkedItemCategory.WordTable, GetFormattedDescriptiveName(Properties.Resources.LinkedWordTable));
                    }
                }
                else
                {
                    // This branch is reached only for shapes that are not OLE objects: native
                    // tables first, then native charts, and anything else is reported as a
                    // picture.
                    if (shape.Type == Microsoft.Office.Core.MsoShapeType.msoTable)
                    {
                        return new LinkedItemTypeInfo(LinkedItemCategory.PowerPointTable, GetFormattedDescriptiveName(Properties.Resources.LinkedPowerPointTable));
                    }

                    if(TryGetHasChart(shape))
                    {
                        return new LinkedItemTypeInfo(LinkedItemCategory.ExcelChart07, GetFormattedDescriptiveName(Properties.Resources.LinkedExcelChart));
                    }

                    return new LinkedItemTypeInfo(LinkedItemCategory.Picture, GetFormattedDescriptiveName(Properties.Resources.LinkedPicture));                
                }
                
                // An OLE object whose ProgID matches none of the known kinds falls through to this
                // point and is reported as Invalid.
                OfficeLogger.Error("Couldn't identify the linked item type.");
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }

            return new LinkedItemTypeInfo(LinkedItemCategory.Invalid, Properties.Resources.LinkedInvalid);
        }

        /// <summary>
        /// Determine whether the linked text should be included in the selection.
        /// </summary>
        /// <param name="selectedTextRange">The specific textrange selected</param>
        /// <param name="linkedTextRange">linktext tag</param>
        public static bool ShouldLinkedTextBeIncluded(TextRange selectedTextRange, TextRange linkedTextRange)
        {
            try
            {
                var selStart = selectedTextRange.Start;
                // End is exclusive: for a range with Start 5 and Length 3, End is 8.
                var selEnd = selStart + selectedTextRange.Length;

                var linkStart = linkedTextRange.Start;
                var linkEnd = linkStart + linkedTextRange.Length;                

                //INSERTION POINT
                if (selStart == selEnd)
                {
                    // A caret placed at either edge of the link counts as inside. With the link
                    // spanning 5 to 8, a caret at 5 or at 8 returns true.
                    if (selStart >= linkStart && selStart <= linkEnd)
                    {
                        return true;
                    }
                }
                else //RANGE
                {
                    //selection contains or equals link tag
                    if (selStart <= linkStart && selEnd >= linkEnd)
                    {
                        return true;
                    }
                    
                    //link tag contains or equals selection
                    if (selStart >= linkStart && selEnd <= linkEnd)
                    {
                        return true;                    
                    }
                    
                    //sel start is inside tag
                    if (selStart > linkStart && selStart < linkEnd)
                    {
                        return true;
                    }

                    //sel end is inside tag
                    if (selEnd < linkEnd && selEnd > linkStart)
                    {
                        return true;
                    }
                }
                return false;
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
                return false;
            }
        }

        /// <summary>
        /// Attempt to get prod id and ignore errors from shape not being the right type.
        /// </summary>
        /// <param name="shape"></param>
        /// <returns></returns>
        [DebuggerStepThrough]
        private static string TryGetProgId(Shape shape)
        {
            try
            {
                return shape.OLEFormat.ProgID;
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Attempt to get linked chart from the shape and suppress exceptions if its not the right type.
        /// </summary>
        /// <param name="shape"></param>
        /// <returns></returns>
        [DebuggerStepThrough]
        private static bool TryGetHasChart(Shape shape)
        {
            try
            {
                // COM booleans use -1 for true (msoTrue). The dynamic call fails on shapes that
                // have no HasChart property, and that case returns false.
                return ((dynamic)shape).HasChart == -1;
            }
            catch (Exception)
            {
                return false;
            }
        }
        #region helper classes
        /// <summary>
        /// Holds a category together with its display name, which is the link prefix followed by
        /// the type name.
        /// </summary>
        public class LinkedItemTypeInfo
        {
            public LinkedItemTypeInfo(LinkedItemCategory type, string name)
            {
                Name = name;
                Type = type;
            }

            public LinkedItemCategory Type { get; private set; }
            public string Name { get; private set; }
        }
        #endregion

        public string Name => _name;

        public Shape LinkedItemShape => _shape;

        public int Index => _slideIndex;

        public int SlideID => _slide.SlideID;

        public float Left => _shape.Left;

        public float Top => _shape.Top;

        /// <summary>
        /// Highlights the specified color.
        /// </summary>
        /// <param name="color">The color.</param>
        public void Highlight(System.Drawing.Color color)
        {
            try
            {                                
                // Any existing highlight is removed first, so repeated calls never leave stacked
                // overlays behind.
                UnHighlight();
                if (_typeInfo.Type == LinkedItemCategory.Invalid)
                {
                    return;
                }

                PowerPointHighlighter.Bounds bounds;
                PowerPointHighlighter.Modes mode;                

                if (_typeInfo.Type == LinkedItemCategory.TextLink)
                {
                    var textRange = _linkedItem.GetLinkedTextRange();
                    if (textRange == null)
                    {
                        OfficeLogger.Error("Failed to get text range object for Linked Text Item.");
                        return;
                    }

                    // Text links are boxed around the linked run of text only; other kinds are
                    // outlined around the whole shape.
                    bounds = new PowerPointHighlighter.Bounds(textRange, 0);
                    // The text bounds are measured relative to the table cell, so the table offset
                    // is added when the text sits inside a table.
                    if (_shape.HasTable == Microsoft.Office.Core.MsoTriState.msoTrue)
                    {
                        bounds.AddTableOffSet(_shape);
                    }
                    mode = PowerPointHighlighter.Modes.SolidBox;
                }
                else
                {
                    bounds = new PowerPointHighlighter.Bounds(_shape, 0);
                    mode = PowerPointHighlighter.Modes.Outline;
                }

                // The highlighter is kept so that UnHighlight can dispose it later.
                _highlighter = new PowerPointHighlighter(_slide, new List<PowerPointHighlighter.Bounds> { bounds }, color, mode, 10);                
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
        }

        /// <summary>
        /// UnHighlights this instance.
        /// </summary>
        public void UnHighlight()
        {
            try
            {
                if (_highlighter != null)
                {
                    _highlighter.Dispose();
                }

                // The field is cleared even when it was already null, so a later call never
                // disposes the same highlighter twice.
                _highlighter = null;
            }
            catch(Exception ex)
            {
                OfficeLogger.Error(ex);
            }
        }

        public ActiveObjectSelectionType Type => ActiveObjectSelectionType.LinkedItem;

        public bool IsSameAs(IActiveObjectSelection other)
        {
            // Only another linked item selection can match; equality is decided by the underlying
            // linked items, not by the shapes.
            var that = other as PowerPointLinkedItemSelection;
            if (that ==null)
                return false;
            return _linkedItem.IsSameAs(that._linkedItem);
        }

        public bool IsSameSelectedObject(IActiveObjectSelection other)
        {
            return IsSameAs(other);
        }

        #region ILinkedItemInfo Members

        string ILinkedItemInfo.Type
        {
            get { return _linkedItem.Type; }
        }

        string ILinkedItemInfo.SourceFile
        {
            get { return _linkedItem.SourceFile; }
        }

        string ILinkedItemInfo.SourceFilePath
        {
            get { return _linkedItem.SourceFilePath; }
        }

        string ILinkedItemInfo.LastUpdated
        {
            get { return _linkedItem.LastUpdated; }
        }

        string ILinkedItemInfo.WarningMsg
        {
            get { return _linkedItem.WarningMsg; }
        }
        #endregion ILinkedItemInfo Members
    }
}
