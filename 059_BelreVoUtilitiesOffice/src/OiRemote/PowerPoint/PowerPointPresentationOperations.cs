/*
 * Carries out presentation-level PowerPoint operations against the active presentation, or against
 * one passed in where a method accepts it. Every method that needs the active presentation goes
 * through `GetActivePresentation`, so each reports a missing presentation with the same exception.
 * Slides are found by id through the slide selector. Slide masters and layouts are found by name
 * with case-insensitive matching, and the first match wins. Listing open presentations decides
 * which one is active by window handle when PowerPoint has an active window, and otherwise by
 * comparing file names with the active presentation. Tag calls are forwarded to the injected
 * tagger.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Utilities.Office.Finster.Services;
using BelreVo.Utilities.Office.Finster.Types;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using BelreVo.Utilities.Office.OiRemote.PowerPoint.Models;
using BelreVo.Utilities.Office.PowerPoint;
using BelreVo.Utilities.Office.PowerPoint.Exceptions;
using PowerPointNoActivePresentationException = BelreVo.Utilities.Office.PowerPoint.Exceptions.PowerPointNoActivePresentationException;
using BelreVo.Utilities.Office.PowerPoint.Interfaces;
using Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.Utilities.Office.OiRemote.PowerPoint {
    public class PowerPointPresentationOperations : IPowerPointPresentationOperations, IPresentationTagger {
        private readonly IPowerPointApplicationWrapper _pptApplication;
        private readonly IPowerPointSlideSelector _pptSlideSelector;
        private readonly IPresentationPropertiesProvider _presentationPropertiesProvider;
        private readonly IPresentationTagger _presentationTagger;

        /// <summary>
        /// Creates a default slide selector and a default properties provider, and passes them to
        /// the full constructor.
        /// </summary>
        public PowerPointPresentationOperations(IPowerPointApplicationWrapper pptApplication, IPresentationTagger presentationTagger)
            : this(pptApplication, new PowerPointSlideSelector(), new PresentationPropertiesProvider(), presentationTagger) {
        }

        /// <summary>
        /// Every dependency is required, and a null argument throws `ArgumentNullException`.
        /// </summary>
        public PowerPointPresentationOperations(IPowerPointApplicationWrapper pptApplication, IPowerPointSlideSelector pptSlideSelector,
            IPresentationPropertiesProvider presentationPropertiesProvider, IPresentationTagger presentationTagger) {
            _pptApplication = pptApplication ?? throw new ArgumentNullException(nameof(pptApplication));
            _pptSlideSelector = pptSlideSelector ?? throw new ArgumentNullException(nameof(pptSlideSelector));
            _presentationPropertiesProvider = presentationPropertiesProvider ?? throw new ArgumentNullException(nameof(presentationPropertiesProvider));
            _presentationTagger = presentationTagger ?? throw new ArgumentNullException(nameof(presentationTagger));
        }

        /// <summary>
        /// Both a failure while reading `ActivePresentation` and a null result become
        /// `PowerPointNoActivePresentationException`, so callers handle one exception type when no
        /// presentation is open.
        /// </summary>
        public Presentation GetActivePresentation() {
            Presentation? pres;
            try {
                pres = _pptApplication.ActivePresentation;
            } catch (Exception) {
                throw new PowerPointNoActivePresentationException();
            }
            return pres ?? throw new PowerPointNoActivePresentationException();
        }

        public IList<OIRemotePresentation> GetOpenPresentations() {
            // The active presentation is fetched first so that, with none open, the call fails
            // before anything is enumerated; it is also needed for the name fallback below.
            Presentation activePres = GetActivePresentation(); // may throw

            IList<Presentation> openPresentations = _pptApplication.GetOpenPresentations;
            if (openPresentations == null || openPresentations.Count == 0)
                throw new PowerPointNoActivePresentationException();

            // The active window's handle, or null when PowerPoint has no active window. It chooses
            // how each presentation's `isActive` flag is computed in the loop.
            var activeHwnd = _pptApplication.HasActiveWindow && _pptApplication.ActiveWindow != null
                ? _pptApplication.ActiveWindow?.HWND
                : (int?)null;

            var results = new List<OIRemotePresentation>(openPresentations.Count);
            foreach (var p in openPresentations) {
                // With a handle, a presentation is active when one of its windows has that handle;
                // without one, it is active when its full name, or failing that its name, matches
                // the active presentation.
                var isActive = activeHwnd.HasValue
                    ? IsActiveByHwnd(p, activeHwnd.Value)
                    : SamePresentationByIdentity(p, activePres);

                results.Add(new OIRemotePresentation(
                    p.Name,
                    p.Path,
                    p.FullName,
                    p.Saved == Microsoft.Office.Core.MsoTriState.msoTrue,
                    p.ReadOnly == Microsoft.Office.Core.MsoTriState.msoTrue,
                    isActive,
                    _presentationPropertiesProvider.GetOpenPresentationId(p),
                    _presentationPropertiesProvider.GetCreationDate(p),
                    _presentationPropertiesProvider.GetAuthorHash(p)
                ));
            }

            return results;
        }

        public int GetSlideCount() {
            Presentation pres = GetActivePresentation();
            return pres.Slides.Count;
        }

        public SlideSetup GetSlideSetup() {
            Presentation pres = GetActivePresentation();
            // Page sizes are in points, as SlideSetup's height and width are.
            PageSetup? ps = pres.PageSetup;
            if (ps is null)
                throw new InvalidOperationException("Active presentation has no PageSetup.");
            return new SlideSetup(
                   firstSlideNumber: ps.FirstSlideNumber,
                   height: ps.SlideHeight,
                   width: ps.SlideWidth);
        }

        /// <summary>
        /// When no presentation is given, the active one is used; the JSON and the chart method are
        /// passed through unchanged.
        /// </summary>
        public PerformBatchPPTOperationsResult PerformBatchOperations(string json, Presentation? presentation = null, ChartCreateMethod? chartCreateMethod = default) {
            presentation ??= GetActivePresentation();
            return PerformBatchPPTOperations.PerformOperations(presentation, json, chartCreateMethod);
        }

        public void DeleteSlide(string slideId, Presentation? presentation = null) {
            presentation ??= GetActivePresentation();
            Slide targetSlide = _pptSlideSelector.FindSlideById(presentation, slideId);
            targetSlide.Delete();
        }

        /// <summary>
        /// The active presentation is checked before the empty-input return, so a null or empty
        /// `slideIds` still throws when no presentation is open.
        /// </summary>
        public void SelectSlides(string[] slideIds) {
            Presentation pres = GetActivePresentation();
            if (slideIds == null || slideIds.Length == 0) return;

            Slide[] slides = slideIds
                .Select(slideId => _pptSlideSelector.FindSlideById(pres, slideId))
                .ToArray();

            // Slide indexes are collected in the requested order. For example, ids whose slides
            // sit at positions 2 and 5 give `Range([2, 5])`, which selects both slides.
            int[] slideIndices = new int[slides.Length];
            for (int i = 0; i < slides.Length; i++)
                slideIndices[i] = slides[i].SlideIndex;

            pres.Slides.Range(slideIndices).Select();
        }

        public void ValidateSlideExists(string slideId) {
            // The found slide is discarded, so any effect comes from `GetActivePresentation` and
            // `FindSlideById` themselves.
            Presentation pres = GetActivePresentation();
            _pptSlideSelector.FindSlideById(pres, slideId);
        }

        public string AddNewSlide(Presentation? presentation = null, string? targetSlideId = null, string? layoutName = null, string? slideMasterName = null) {
            presentation ??= GetActivePresentation();

            // A blank target puts the new slide first (index 1). Otherwise it goes right after the
            // target: a target at index 3 gives an insert position of 4.
            int insertAt = string.IsNullOrWhiteSpace(targetSlideId)
                ? 1
                : _pptSlideSelector.FindSlideById(presentation, targetSlideId).SlideIndex + 1;

            Slide newSlide;

            // A layout name is looked up in the named master, or in the presentation's default
            // master when no master name is given.
            if (!string.IsNullOrWhiteSpace(layoutName)) {
                Master design = string.IsNullOrWhiteSpace(slideMasterName)
                    ? presentation.SlideMaster
                    : FindSlideMasterByName(presentation, slideMasterName!);

                CustomLayout layout = FindLayoutByName(design, layoutName);
                newSlide = presentation.Slides.AddSlide(insertAt, layout);
            } else if (!string.IsNullOrWhiteSpace(slideMasterName)) {
                Master design = FindSlideMasterByName(presentation, slideMasterName);
                // Interop collections are 1-based, so a master given without a layout uses that
                // master's first custom layout.
                CustomLayout layout = design.CustomLayouts[1];
                newSlide = presentation.Slides.AddSlide(insertAt, layout);
            } else {
                // default = Blank layout
                newSlide = presentation.Slides.Add(insertAt, PpSlideLayout.ppLayoutBlank);
            }
            // The returned value is the new slide's `SlideID` as text, not its position.
            return newSlide.SlideID.ToString();
        }

        public void SetSlideLayout(string slideId, string layoutName, string? slideMasterName = null, Presentation? presentation = null) {
            presentation ??= GetActivePresentation();
            Slide target = _pptSlideSelector.FindSlideById(presentation, slideId);
            // The layout is searched in the named master when one is given, otherwise in the
            // default master. An unknown master or layout name throws before the slide is changed.
            Master design = string.IsNullOrWhiteSpace(slideMasterName)
                ? presentation.SlideMaster
                : FindSlideMasterByName(presentation, slideMasterName!);
            target.CustomLayout = FindLayoutByName(design, layoutName);
        }

        /// <summary>
        /// Both tag methods forward to the injected tagger, so this class satisfies
        /// `IPresentationTagger` without keeping tags itself.
        /// </summary>
        public void AddPresentationTags(Presentation presentation, IReadOnlyDictionary<string, string> tags) {
            _presentationTagger.AddPresentationTags(presentation, tags);
        }


        public IReadOnlyDictionary<string, string> GetPresentationTags(Presentation presentation) {
            return _presentationTagger.GetPresentationTags(presentation);
        }

        private static Microsoft.Office.Interop.PowerPoint.Master FindSlideMasterByName(Presentation presentation, string name) {
            // Walks each design's slide master and returns the first whose name matches ignoring
            // case; if none matches, it throws the slide-master-not-found exception.
            foreach (Design design in presentation.Designs) {
                Microsoft.Office.Interop.PowerPoint.Master slideMaster = design.SlideMaster;
                if (string.Equals(slideMaster.Name, name, StringComparison.OrdinalIgnoreCase))
                    return slideMaster;
            }
            throw new PowerPointSlideMasterNotFoundException($"Slide master '{name}' not found in the presentation.");
        }

        private static CustomLayout FindLayoutByName(Microsoft.Office.Interop.PowerPoint.Master master, string name) {
            // Matches layout names ignoring case within one master only, so a layout that exists
            // only in another master is not found here.
            foreach (CustomLayout layout in master.CustomLayouts) {
                if (string.Equals(layout.Name, name, StringComparison.OrdinalIgnoreCase))
                    return layout;
            }
            throw new PowerPointSlideLayoutNotFoundException($"Layout '{name}' not found in slide master '{master.Name}'.");
        }

        private static bool IsActiveByHwnd(Presentation presentation, int activeHwnd) {
            // Null window entries are skipped, and a presentation with no windows is never treated
            // as active.
            foreach (DocumentWindow? win in presentation.Windows) {
                if (win != null && win.HWND == activeHwnd) return true;
            }
            return false;
        }

        /// <summary>
        /// Full names decide whenever both are non-blank. Only when either is blank or unreadable
        /// are plain names compared, and a blank name on `a` never matches. For example,
        /// "Deck.pptx" and "DECK.PPTX" compare equal.
        /// </summary>
        private static bool SamePresentationByIdentity(Presentation a, Presentation b) {
            if (a == null || b == null) return false;
            string? aFull = SafeGet(() => a.FullName);
            string? bFull = SafeGet(() => b.FullName);

            if (!string.IsNullOrWhiteSpace(aFull) && !string.IsNullOrWhiteSpace(bFull))
                return string.Equals(aFull, bFull, StringComparison.OrdinalIgnoreCase);

            string? aName = SafeGet(() => a.Name);
            string? bName = SafeGet(() => b.Name);
            return !string.IsNullOrWhiteSpace(aName) &&
                   string.Equals(aName, bName, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Any exception from the getter yields `default`, which is null for the string reads
        /// above. That null sends the comparison to the name fallback or makes it false.
        /// </summary>
        private static T? SafeGet<T>(Func<T> get) {
            try { return get(); } catch { return default; }
        }
    }
}
