/*
 * Shape operations on the active presentation: selecting shapes on a slide, and finding or
 * deleting one shape from a `ShapeRef`. A slide is resolved by its id through the slide selector,
 * and a shape by its numeric id on that slide through the shape selector. An id that does not
 * parse as an integer and an id with no matching shape both produce the same shape-not-found
 * exception. Tag calls are forwarded to the injected shape tagger.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using DMInterfaces.Pitchbook.Models.PrimitivesApi;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using BelreVo.Utilities.Office.PowerPoint;
using BelreVo.Utilities.Office.PowerPoint.Exceptions;
using BelreVo.Utilities.Office.PowerPoint.Interfaces;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.Utilities.Office.OiRemote.PowerPoint {
    public class PowerPointShapeOperations : IPowerPointShapeOperations, IShapeTagger {
        private readonly IPowerPointApplicationWrapper _pptApplication;
        private readonly IPowerPointPresentationOperations _presentationOperations;
        private readonly IPowerPointShapeSelector _shapeSelector;
        private readonly IPowerPointSlideSelector _slideSelector;
        private readonly IShapeTagger _shapeTagger;

        public PowerPointShapeOperations(IPowerPointApplicationWrapper pptApplication,
            IPowerPointPresentationOperations presentationOperations, IShapeTagger shapeTagger)
            : this(pptApplication, new PowerPointShapeSelector(), new PowerPointSlideSelector(), presentationOperations, shapeTagger) {
        }

        /// <summary>
        /// Dependencies are stored as given without null checks, so a null one only fails when a
        /// method first uses it.
        /// </summary>
        public PowerPointShapeOperations(IPowerPointApplicationWrapper pptApplication, IPowerPointShapeSelector shapeSelector,

            IPowerPointSlideSelector slideSelector, IPowerPointPresentationOperations presentationOperations, IShapeTagger shapeTagger) {
            _shapeSelector = shapeSelector;
            _slideSelector = slideSelector;
            _pptApplication = pptApplication;
            _presentationOperations = presentationOperations;
            _shapeTagger = shapeTagger;
        }

        public void SelectShapes(string slideId, IEnumerable<string> shapeIds) {
            Presentation pres = _presentationOperations.GetActivePresentation();

            // Without an active window nothing is selected, and the method returns quietly instead
            // of throwing.
            if (!_pptApplication.HasActiveWindow) return;

            // The window is put into Normal view before it navigates to the slide and changes the
            // selection, whatever view it was in.
            if (_pptApplication.ActiveWindow.ViewType != PpViewType.ppViewNormal) {
                _pptApplication.ActiveWindow.ViewType = PpViewType.ppViewNormal;
            }

            var targetSlide = _slideSelector.FindSlideById(pres, slideId);
            if (targetSlide == null) {
                throw new PowerPointSlideNotFoundException(PowerPointId.ParseOrNull(slideId));
            }
            _pptApplication.ActiveWindow.View.GotoSlide(targetSlide.SlideIndex);

            // The current selection is cleared before the new ids are examined. An empty id list
            // therefore leaves the target slide shown with nothing selected.
            _pptApplication.TryGetActiveSelection?.Unselect();


            // A null `shapeIds` becomes an empty array and blank ids are dropped; for example
            // ["5", " ", "7"] becomes ["5", "7"].
            var ids = shapeIds?
                .Where(id => !string.IsNullOrWhiteSpace(id))
                .ToArray()
                ?? Array.Empty<string>();

            if (ids.Length == 0)
                return;

            // Each id is mapped to its shape's name. Any id that is unknown or non-numeric throws
            // before anything is selected, so the selection is never partly applied.
            string[] names = ids
                .Select(shapeId => GetShapeOrThrow(pres, targetSlide, shapeId).Name)
                .ToArray();

            if (names.Length == 0)
                return;

            // The shapes are selected by name as one range, and `msoTrue` makes this range replace
            // any existing selection.
            targetSlide.Shapes.Range(names).Select(MsoTriState.msoTrue);
        }

        /// <summary>
        /// The shape is resolved through `GetShape`, so a missing slide or shape throws before
        /// anything is deleted.
        /// </summary>
        public void DeleteShape(ShapeRef shapeRef) {
            var shape = GetShape(shapeRef);
            shape.Delete();
        }

        public Shape GetShape(ShapeRef shapeRef) {
            Presentation pres = _presentationOperations.GetActivePresentation();
            var slide = _slideSelector.FindSlideById(pres, shapeRef.SlideId);
            if (slide == null) {
                throw new PowerPointSlideNotFoundException(PowerPointId.ParseOrNull(shapeRef.SlideId));
            }

            // The name from the reference is used only in the not-found exception; the lookup
            // itself is by id alone.
            return GetShapeOrThrow(pres, slide, shapeRef.Id, shapeRef.Name);
        }

        /// <summary>
        /// All three tag methods forward to the injected shape tagger unchanged.
        /// </summary>
        public void AddShapeTags(ShapeRef shape, IReadOnlyDictionary<string, string> tags) {
            _shapeTagger.AddShapeTags(shape, tags);
        }

        public string GetTagValue(ShapeRef shapeRef, string tagName) {
            return _shapeTagger.GetTagValue(shapeRef, tagName);
        }

        public Shape[] AddTagsToPreslinkedComponentAndTitle(ShapeRef shapeRef, string selectedComponentName) {
            return _shapeTagger.AddTagsToPreslinkedComponentAndTitle(shapeRef, selectedComponentName);
        }

        private Shape GetShapeOrThrow(Presentation pres, Slide slide, string id) {
            return GetShapeOrThrowCore(pres, slide, id, name: null);
        }

        private Shape GetShapeOrThrow(Presentation pres, Slide slide, string id, string? name) {
            return GetShapeOrThrowCore(pres, slide, id, name);
        }

        /// <summary>
        /// An id such as "abc" fails to parse and is reported as not found, exactly like a numeric
        /// id with no shape on the slide.
        /// </summary>
        private Shape GetShapeOrThrowCore(Presentation pres, Slide slide, string id, string? name) {
            if (!int.TryParse(id, out var shapeId)) {
                throw CreateShapeNotFound(id, name);
            }

            var shape = _shapeSelector.GetShapeByID(pres, shapeId, slide.SlideID);
            return shape ?? throw CreateShapeNotFound(id, name);
        }

        /// <summary>
        /// The name is included in the exception when the caller supplied one; `SelectShapes`
        /// passes none.
        /// </summary>
        private static Exception CreateShapeNotFound(string shapeId, string? name) {
            var parsedId = PowerPointId.ParseOrNull(shapeId);

            if (name is not null) {
                return new PowerPointShapeNotFoundException(parsedId, name);
            }

            return new PowerPointShapeNotFoundException(parsedId);
        }
    }
}
