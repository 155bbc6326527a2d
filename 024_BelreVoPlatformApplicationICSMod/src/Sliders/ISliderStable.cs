/*
 * Declares slider management by name: add, remove, read and set a position as a double, and
 * refresh all.
 */
using System;

namespace BelreVo.Platform.Application.ICS.Model.Sliders
{
    public interface ISliderStable
    {
        void AddSlider(String sliderName);

        void RemoveSlider(String sliderName);

        Double GetSliderPosition(String sliderName);

        void SetSliderPosition(String sliderName, Double position);

        void RefreshAllSliders();
    }
}
