using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Model.Sliders;

namespace BelreVo.Platform.Application.ICS.Model.Batching
{
    /// <summary>
    /// Implementation of ISliderStable for the batch tool's requirements.
    /// </summary>
    public class BatchSliderStable : ISliderStable
    {
        /// <summary>
        /// <see cref="ISliderStable.AddSlider"/>
        /// </summary>
        public void AddSlider(string sliderName)
        {
            // The batch tool keeps no sliders, so adding one only validates the name.
            Contract.Requires(sliderName != null);
        }

        /// <summary>
        /// <see cref="ISliderStable.RemoveSlider"/>
        /// </summary>
        public void RemoveSlider(string sliderName)
        {
            // Removing a slider only validates the name; there is nothing to remove.
            Contract.Requires(sliderName != null);
        }

        /// <summary>
        /// <see cref="ISliderStable.GetSliderPosition"/>
        /// </summary>
        public double GetSliderPosition(string sliderName)
        {
            // Every slider reports position 0, whatever its name.
            Contract.Requires(sliderName != null);

            return 0;
        }

        /// <summary>
        /// <see cref="ISliderStable.SetSliderPosition"/>
        /// </summary>
        public void SetSliderPosition(string sliderName, double position)
        {
            // The position is discarded, so a following GetSliderPosition still returns 0.
            Contract.Requires(sliderName != null);
        }

        /// <summary>
        /// <see cref="ISliderStable.RefreshAllSliders"/>
        /// </summary>
        public void RefreshAllSliders()
        {
        }
    }
}
