using BelreVo.Interop.CoiDirector;
using BelreVo.OiRemote.Coi.Interfaces;
using BelreVo.OiRemote.Shims.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using BelreVo.Utilities.Office.PowerPoint.Exceptions;
using System;

namespace BelreVo.OiRemote.Shims.Services
{
    public partial class PowerPointActiveGraphShim : IPowerPointActiveGraphShim
    {
        private readonly IPowerPointApplicationWrapper _pptWrapper;

        private readonly ICoiDirectorInternal _coiDirector;
        private readonly ICoiEventFactory _coiEventFactory;

        public PowerPointActiveGraphShim(
            ICoiDirectorInternal coiDirector,
            ICoiEventFactory coiEventFactory,
            IPowerPointApplicationWrapper pptWrapper)
        {
            _coiDirector = coiDirector;
            _coiEventFactory = coiEventFactory;
            // These arguments are not null-checked, so a null only fails when AddActiveGraph runs.
            _pptWrapper = pptWrapper;
        }

        public bool AddActiveGraph(string content)
        {
            if (content == null)
            {
                throw new ArgumentNullException(nameof(content));
            }

            // The presentation check must come first; the active-slide check is only meaningful
            // when a presentation exists.
            if (!_pptWrapper.HasActivePresentation)
            {
                throw new PowerPointNoActivePresentationException();
            }
            if (!_pptWrapper.HasActiveSlide)
            {
                throw new PowerPointNoActiveSlideException(
                    "Could not add an ActiveGraph because there is no active slide selected.");
            }

            // CoiEvent: Graph.InsertAGFromCoiEvent
            // Purpose: Insert an ActiveGraph (AG) chart onto the active slide of a PowerPoint presentation
            // Behavior: Configures, loads, and inserts an FDS chart containing the provided AG content
            // Parameters:
            //   CHART_CONTENT (string) - Embedded AG content format specifying chart configuration
            // Return:
            //   RESULT (bool) - True if chart was successfully configured, loaded, and inserted
            ICoiEvent coiEvent = _coiEventFactory.CreateCoiEvent();
            coiEvent.ActionID = "Graph.InsertAGFromCoiEvent";
            coiEvent.SetProperty("CHART_CONTENT", content);
            // RESULT is read from the same event object after a synchronous post, and the cast
            // throws if it was left unset.
            _coiDirector.PostCoiEvent(coiEvent);

            return (bool)coiEvent.GetProperty("RESULT");
        }
    }
}
