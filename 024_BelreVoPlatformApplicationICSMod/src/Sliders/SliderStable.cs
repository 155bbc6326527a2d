using System.Collections.Concurrent;
using System.Collections.Generic;
using System.ComponentModel.Composition;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Interop.WelleDorUnicode;
using BelreVo.Platform.Application.ICS.General;

namespace BelreVo.Platform.Application.ICS.Model.Sliders
{
    /// <summary>
    ///     Responsible for knowing all sliders that exist. And for pushing the current slider positions to the chart's
    ///     <see cref="IChartWrapper" />./>
    /// </summary>
    [Export(typeof(ISliderStable))]
    [PartCreationPolicy(CreationPolicy.Shared)]
    public class SliderStable : ISliderStable
    {
        #region Instance Data

        /// <summary>
        ///     Gets the collection of all currently active sliders on the chart model.
        /// </summary>
        private readonly IDictionary<string, Slider> _activeSliders = new ConcurrentDictionary<string, Slider>();

        /// <summary>
        ///     The wrapper interface to the SA-provided fds chart control.
        /// </summary>
        private readonly IChartWrapper _fdsChart;

        /// <summary>
        ///     Names of all sliders whose sliders are currently being moved on the UI thread.
        /// </summary>
        private ISet<string> _slidersBeingMoved = new HashSet<string>();

        #endregion

        #region Methods

        #region ISliderStable

        /// <summary> Creates and adds the specified slider to the list of active sliders. </summary>
        public void AddSlider(string sliderName)
        {
            Contract.Requires(sliderName != null);

            // Replacing an existing entry resets that slider's position to a fresh Slider, and the
            // chart is asked to add it again.
            _activeSliders[sliderName] = new Slider(sliderName);
            string[] sliderNameArray = {sliderName};
            // The chart control's object actions take their arguments as a string array, so the
            // single name is wrapped.
            _fdsChart.ObjectAction(string.Empty, default(ActionFlags), "AddSlider", sliderNameArray);
        }

        /// <summary> Removes the specified slider from the list of active sliders. </summary>
        public void RemoveSlider(string sliderName)
        {
            Contract.Requires(sliderName != null);

            // Removing an unknown name does nothing locally, but the delete action is still sent
            // to the chart.
            _activeSliders.Remove(sliderName);
            string[] sliderNameArray = {sliderName};
            _fdsChart.ObjectAction(string.Empty, default(ActionFlags), "DeleteSlider", sliderNameArray);
            // Clearing the moving flag stops a later slider with the same name from being skipped
            // in pushes.
            _slidersBeingMoved.Remove(sliderName);
        }

        /// <summary>
        /// Throws KeyNotFoundException for a name that was never added or has since been removed.
        /// </summary>
        public double GetSliderPosition(string sliderName)
        {
            Contract.Requires(sliderName != null);

            if (!_activeSliders.TryGetValue(sliderName, out var slider))
                throw new KeyNotFoundException("sliderName");

            double position = slider.Position;
            return position;
        }

        public void SetSliderPosition(string sliderName, double position)
        {
            Contract.Requires(sliderName != null);

            // The name must have been added first; the stored position is only updated for known
            // sliders.
            if (!_activeSliders.TryGetValue(sliderName, out var slider))
                throw new KeyNotFoundException("sliderName");
            slider.Position = position;

            // If the slider is currently being moved on the UI thread, do not wipe out the 
            // position coming in from that action.
            if (!_slidersBeingMoved.Contains(sliderName))
                _fdsChart.MoveSlider(sliderName, position);
        }

        #endregion

        #region ISliderInternal

        /// <summary>
        ///     Refreshes the position of all active sliders to their last known position and then requests that the chart
        ///     redraw. Should only be called when all slider positions have actually been updated.
        /// </summary>
        /// <remarks>On redraw, existing sliders will also be snapped to the nearest data point.</remarks>
        public void RefreshAllSliders()
        {
            // With no sliders there is nothing to push, so the chart refresh is skipped as well.
            if (!_activeSliders.Any())
            {
                return;
            }

            // The synchronous refresh runs before positions are sent, so the positions are applied
            // after it and the final Refresh redraws with them.
            _fdsChart.ForceSynchronousRefresh();

            // Do not send stale positions for sliders that are being moved on the UI thread.
            _fdsChart.SetSliderInfo(
                _activeSliders.Values.Where(s => !_slidersBeingMoved.Contains(s.Name))
                              .Select(slider => new KeyValuePair<string, double>(slider.Name, slider.Position)));

            // This redraw snaps each slider to the nearest data point, so positions read back
            // later may differ from the ones sent.
            _fdsChart.Refresh();
        }

        #endregion

        #region Event Handlers

        /// <summary>
        /// The drop ends the user's drag; from then on, pushes from the model reach this slider
        /// again.
        /// </summary>
        private void OnSliderDrop(object sender, SliderDropEventArgs sliderDropEventArgs)
        {
            _slidersBeingMoved.Remove(sliderDropEventArgs.SliderName);
        }

        /// <summary>
        /// While a slider is picked, model updates only change the stored position and are not sent
        /// to the chart.
        /// </summary>
        private void OnSliderPick(object sender, SliderPickEventArgs e)
        {
            _slidersBeingMoved.Add(e.SliderName);
        }

        #endregion

        #endregion

        #region Initialization

        /// <summary> Ctor. </summary>
        /// <param name="chart"> The wrapper to the chart implementation. </param>
        [ImportingConstructor]
        public SliderStable(IChartWrapper chart)
        {
            // The handlers stay attached to the shared chart wrapper for as long as this part
            // lives.
            _fdsChart = chart;
            _fdsChart.SliderPick += OnSliderPick;
            _fdsChart.SliderDrop += OnSliderDrop;
        }

        #endregion
    }
}
