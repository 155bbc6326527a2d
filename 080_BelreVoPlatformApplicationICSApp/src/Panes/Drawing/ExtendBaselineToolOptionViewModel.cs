/*
 * Presents an extend-line option as a checkbox plus a direction choice, then folds them back into
 * one direction value. The constructor splits the incoming value: None means unchecked, and any
 * other value means checked with that direction preselected. The choices come from enum members
 * that have a display description. GenerateConfigurationOptionAsync reverses the split, so
 * unchecking yields None whatever direction is selected.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Composition;
using System.Linq;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General.Composition;
using BelreVo.Platform.Application.ICS.Model.Drawings;
using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions;
using BelreVo.Platform.Application.ICS.Model.SystemWidePreferences;

namespace BelreVo.Platform.Application.ICS.Application.Panes.Drawing {
    public class ExtendBaselineToolOptionViewModel
        : ToolOptionViewModelBase<ExtendLineDirection> {
        private readonly ObservableProperty<bool> _isExtended;
        private readonly ObservableProperty<ExtendLineDirection>
            _selectedExtendDirection;
        private readonly SortedSet<ExtendLineDirection> _extendDirections;

        public bool IsExtended {
            get { return _isExtended.Value; }
            set { _isExtended.Value = value; }
        }

        public ExtendLineDirection SelectedExtendDirection {
            get { return _selectedExtendDirection.Value; }
            set { _selectedExtendDirection.Value = value; }
        }

        public IEnumerable<ExtendLineDirection> ExtendDirections {
            get { return _extendDirections; }
        }

        /// <summary>
        /// Returns an already completed task and reuses the base OptionDescriptor, so the new
        /// option matches the one this view model was built from; for example, IsExtended false
        /// with Both selected gives None.
        /// </summary>
        public override Task<ConfigurationOption> GenerateConfigurationOptionAsync() {
            return
                Tasks.FromResult<ConfigurationOption>(
                    new ConfigurationOption<ExtendLineDirection>(
                        OptionDescriptor,
                        IsExtended
                            ? SelectedExtendDirection
                            : ExtendLineDirection.None)
                    );
        }

        /// <summary>
        /// Passing an empty label makes the base IsLabelVisible false for this option.
        /// </summary>
        public ExtendBaselineToolOptionViewModel(
            [UIServices] IServiceProvider services,
            ConfigurationOption<ExtendLineDirection> option)
            : base(services, option, String.Empty) {
            ExtendLineDirection value = option.Value;
            _isExtended = CreateProperty(
                "IsExtended", value != ExtendLineDirection.None);
            // This reads IsExtended, so _isExtended must be created first. For example, an option
            // value of None gives IsExtended false with Both preselected, and any other value
            // gives IsExtended true with that value selected.
            _selectedExtendDirection = CreateProperty(
                "SelectedExtendDirection",
                IsExtended ? value : ExtendLineDirection.Both);

            _extendDirections = new SortedSet<ExtendLineDirection>(
                CreateAvailableExtendDirections());
        }

        private IEnumerable<ExtendLineDirection>
            CreateAvailableExtendDirections() {
            // Lazily yields each enum member whose display description lookup succeeds and ignores
            // the description text; the sorted set built from it orders members by underlying
            // value and drops repeats.
            foreach (
                ExtendLineDirection direction
                    in Enum.GetValues(typeof (ExtendLineDirection))
                        .Cast<ExtendLineDirection>()) {
                string description;
                if (!direction.TryGetDisplayDescription(out description))
                    continue;

                yield return direction;
            }
        }
    }
}
