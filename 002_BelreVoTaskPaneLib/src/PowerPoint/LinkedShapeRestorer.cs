using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Utilities.Office;
using BelreVo.Utilities.Office.PowerPoint;
using BelreVo.Utilities.Office.PowerPoint.Interfaces;
using Microsoft.Office.Interop.PowerPoint;
using Pane = Microsoft.Office.Interop.PowerPoint.Pane;

namespace BelreVo.TaskPane.Lib.PowerPoint
{
    /// <summary>
    /// Remembers the user's selection before a linked item is selected, and puts it back in
    /// Restore. Shape selections are rebuilt from the slide's shapes. Text and slide selections are
    /// kept as ranges.
    /// </summary>
    public class LinkedShapeRestorer : LinkedObjectRestorer
    {
        #region Constructors

        public LinkedShapeRestorer(Pane originalActivePane, IActiveObjectSelection activeObject, Selection selection) : base(originalActivePane, selection.Type)
        {
            if (LinkedObjectType == PpSelectionType.ppSelectionShapes)
            {
                if (!(activeObject is PowerPointLinkedItemSelection linkedItemSelection))
                {
                    // Without a linked item the not-selected list stays null, and Restore only
                    // does the base restore.
                    return;
                }
                // Must be stored before SelectIt and before the list below, because
                // GetShapesWhichArentSelected reads it.
                OriginalSelectionRange = selection.ShapeRange;
                var linkedItem = linkedItemSelection.GetLinkedItem;
                linkedItem.SelectIt();
                _shapesWhichArentSelected = GetShapesWhichArentSelected(linkedItem);
            }
            else if (LinkedObjectType == PpSelectionType.ppSelectionText)
            { 
                OriginalSelectionRange = selection.TextRange;
            }
            else if (LinkedObjectType == PpSelectionType.ppSelectionSlides)
            {
                OriginalSelectionRange = selection.SlideRange;
            }
        }
        #endregion

        #region Private Methods

        /// <summary>
        /// In order to restore the selection later, the shapes of the active slide are remembered.
        /// The shapes cannot be directly cloned, so their attributes are instead recorded.
        /// 
        /// Currently, that consists of the object's Id and Name.
        /// </summary>
        private List<ShapeInfo> GetAllShapesForActiveSlide()
        {
            var shapeInfos = new List<ShapeInfo>();

            try
            {
                foreach (Shape shape in Globals.PowerPointApplication.ActiveWindow.View.Slide.Shapes)
                {
                    shapeInfos.Add(new ShapeInfo(shape));
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex, "GetAllShapesForActiveSlide");
            }

            return shapeInfos;
        }

        /// <summary>
        /// Shapes are moved back and forth with the retrieve script, so knowing which shapes
        /// are on the slide but not in the selection (which is the definition of a shape we must
        /// restore) is critical.
        /// Starting from all shapes of the active slide, every selected shape other than the linked
        /// shape is removed, and the linked shape is removed as well if it already has a text link.
        /// </summary>
        private List<ShapeInfo> GetShapesWhichArentSelected(IPowerPointLinkedItem linkedItem)
        {
            // Stays null if anything throws before the slide's shapes are read. Restore then stops
            // after the base restore.
            List<ShapeInfo> shapesWhichArentSelected = null;

            try
            {
                var hasLink = linkedItem.IsTextLink();
                var selectionAsRange = OriginalSelectionRange as ShapeRange;
                var linkedShape = linkedItem.GetShape();
                shapesWhichArentSelected = GetAllShapesForActiveSlide();
                if (selectionAsRange != null)
                {
                    foreach (Shape selectedShape in OriginalSelectionRange as ShapeRange)
                    {
                        // The linked shape stays in the list at this point. It is removed below
                        // only when it already has a text link.
                        if (selectedShape.Id != linkedShape.Id)
                        {
                            shapesWhichArentSelected.Remove(new ShapeInfo(selectedShape));
                        }
                    }
                }

                if (hasLink)
                {
                    shapesWhichArentSelected.Remove(new ShapeInfo(linkedShape));
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex, "GetShapesWhichArentSelected");
            }

            return shapesWhichArentSelected;
        }

        /// <summary>
        /// Restores the shape selection: every shape of the active slide that is not among the
        /// remembered shapes is selected, together with the currently selected shape, in a single
        /// Select call.
        /// </summary>
        private void RestoreShapeSelection()
        {
            try
            {
                // The first shape of the current selection is always included, even when it is in
                // the remembered list.
                var originalShape = new ShapeInfo(Globals.PowerPointApplication.ActiveWindow.Selection.ShapeRange[1]);
                Slide activeSlide = Globals.PowerPointApplication.ActiveWindow.View.Slide;
                var shapes = activeSlide.Shapes;
                var shapesToSelect = new List<int>();
                // Shapes are 1-based. Any shape not in the remembered list is selected, including
                // one added since the snapshot.
                for (var i = 1; i <= shapes.Count; i++)
                {
                    var currentShape = new ShapeInfo(shapes[i]);
                    if (!_shapesWhichArentSelected.Contains(currentShape) || originalShape.Equals(currentShape))
                    {
                        shapesToSelect.Add(i);
                    }
                }
                if (shapesToSelect.Count > 0)
                {
                    // msoTrue replaces the current selection instead of adding to it.
                    activeSlide.Shapes.Range(shapesToSelect.ToArray()).Select(Microsoft.Office.Core.MsoTriState.msoTrue);
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex, "RestoreShapeSelection");
            }
        }

        #endregion

        #region Overrides

        public override void Restore()
        {
            try
            {
                base.Restore();

                // Text and slide selections never fill this list, so for them Restore ends after
                // the base restore.
                if (_shapesWhichArentSelected == null)
                {
                    return;
                }

                switch (LinkedObjectType)
                {
                    case PpSelectionType.ppSelectionNone:
                        Globals.PowerPointApplication.ActiveWindow.Selection.Unselect();
                        break;
                    case PpSelectionType.ppSelectionShapes:
                        RestoreShapeSelection();
                        break;
                    case PpSelectionType.ppSelectionSlides:
                        // ensure this is a ppSelectionSlide selection because the return type
                        // of Slides.Range() is SlideRange and the target should not
                        // be type Object but rather what was originally selected
                        ((SlideRange)OriginalSelectionRange).Select();
                        break;
                    case PpSelectionType.ppSelectionText:
                        ((TextRange)OriginalSelectionRange).Select();
                        break;
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex, "Restore");
            }
        }

        #endregion

        #region Private Fields

        private readonly List<ShapeInfo> _shapesWhichArentSelected;

        #endregion

        #region Private Classes for the shape memory functionality

        /// <summary>
        /// Identifies a shape by Id and Name together. List Contains and Remove depend on this
        /// Equals. A null shape gives Id 0 and a null Name.
        /// </summary>
        private class ShapeInfo
        {
            public ShapeInfo(Shape shape)
            {
                if (shape == null)
                {
                    return;
                }
                Id = shape.Id;
                Name = shape.Name;
            }

            private int Id { get; set; }
            private string Name { get; set; }

            public override bool Equals(object obj)
            {
                if (obj == null)
                {
                    return false;
                }
                var shapeToCompare = obj as ShapeInfo;
                if (shapeToCompare == null)
                {
                    return false;
                }
                return Id == shapeToCompare.Id && Name == shapeToCompare.Name;
            }
        }

        #endregion
    }
}
