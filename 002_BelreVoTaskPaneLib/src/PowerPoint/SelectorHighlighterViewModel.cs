/*
 * Highlights the active object of the current PowerPoint selection, in the color from the
 * settings, while the selector is active. A sentinel view model passed to the constructor stands
 * for no selection and is compared by reference; it is never highlighted. Activate turns
 * highlighting on and subscribes to highlight color changes so the highlight is redrawn;
 * Deactivate removes the highlight and the subscription, so the two are meant to be paired. Active
 * fields are highlighted only while IsActiveFieldHighlightingEnabled is true.
 */
using System;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.PowerPoint;
using BelreVo.Utilities.Office;

namespace BelreVo.TaskPane.Lib.PowerPoint
{
    public class SelectorHighlighterViewModel : ViewModelBase
    {
        #region Constructors

        public SelectorHighlighterViewModel(PowerPointActiveObjectViewModel nullActiveObject)
        {
            _nullActiveObject = nullActiveObject;
            // Starting at the sentinel lets UpdateCurrentSelection unhighlight the previous
            // selection without a null check.
            _currentSelection = _nullActiveObject;
        }

        #endregion

        #region Public Methods

        public void UpdateCurrentSelection(PowerPointActiveObjectViewModel curerntSelection)
        {
            // The outgoing selection is unhighlighted unconditionally, the sentinel included,
            // before the new one is stored.
            _currentSelection.ActiveObject.UnHighlight();

            _currentSelection = curerntSelection;

            if (_currentSelection == _nullActiveObject)
            {
                return;
            }

            // Highlighting still depends on the selector being active, so updating while inactive
            // only changes the stored selection.
            HighlightIfNecessary();
        }

        public void Activate()
        {
            _isSelectorActive = true;
            HighlightIfNecessary();
            // Each call adds one handler; a matching Deactivate removes one.
            PowerPointSidebarSettings.SelectorHighlightColor.SettingChanged += SelectorHighlightColor_SettingChanged;
        }

        public void Deactivate()
        {
            _isSelectorActive = false;
            if (_currentSelection != _nullActiveObject)
            {
                _currentSelection.ActiveObject.UnHighlight();
            }

            PowerPointSidebarSettings.SelectorHighlightColor.SettingChanged -= SelectorHighlightColor_SettingChanged;
        }

        #endregion

        #region Public Properties

        public bool IsActiveFieldHighlightingEnabled
        {
            get => _isActiveFieldHighlightingEnabled;
            set
            {
                // Setting true does not reactivate anything; setting false calls Deactivate, which
                // also clears _isSelectorActive, so Activate is needed again afterwards.
                _isActiveFieldHighlightingEnabled = value;

                if (!_isActiveFieldHighlightingEnabled)
                {
                    Deactivate();
                }
            }
        }

        #endregion

        #region Private Methods

        private void SelectorHighlightColor_SettingChanged(object sender, EventArgs e)
        {
            try
            {
                HighlightIfNecessary();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex, "SelectorHighlightColor_SettingChanged");
            }
        }

        private void HighlightIfNecessary()
        {
            try
            {
                if (!_isSelectorActive)
                {
                    return;
                }

                if (_currentSelection == _nullActiveObject)
                {
                    return;
                }

                // An active field selection is skipped while field highlighting is off; other
                // selections are still highlighted.
                if (!IsActiveFieldHighlightingEnabled && (_currentSelection.ActiveObject is ActiveFieldSelection))
                {
                    return;
                }

                // The stored setting is an ARGB integer, turned into a color on every call, so a
                // changed setting takes effect at the next highlight.
                _currentSelection.ActiveObject.Highlight(System.Drawing.Color.FromArgb(PowerPointSidebarSettings.SelectorHighlightColor.Value));
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex, "HighlightIfNecessary");
            }
        }

        #endregion

        #region Private Fields

        private bool _isSelectorActive;
        private PowerPointActiveObjectViewModel _currentSelection;
        private readonly PowerPointActiveObjectViewModel _nullActiveObject;

        private bool _isActiveFieldHighlightingEnabled = true;

        #endregion
    }
}
