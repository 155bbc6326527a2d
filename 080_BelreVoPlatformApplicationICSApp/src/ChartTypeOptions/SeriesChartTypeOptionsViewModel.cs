/*
 * Edits the per-series chart behavior in a dialog. The constructor copies ten boolean flags from a
 * SeriesBehavior into named observable properties and builds a series selector from the behavior's
 * allowable replacements. The public properties read and write those observable values, so the
 * dialog works on its own copies and never writes to the behavior it was given. CreateModelObject
 * reverses the flow: it packs the current flag values and the selector's checked subset into a new
 * SeriesBehavior, so call it once editing is finished.
 */
using System;
using BelreVo.Platform.Application.ICS.Application.Dialogs;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General.ChartTypeBehavior;

namespace BelreVo.Platform.Application.ICS.Application.ChartTypeOptions
{
    /// <summary>
    /// Each flag is held in a readonly ObservableProperty field assigned once in the constructor,
    /// and the matching public bool property only forwards Value to and from that field.
    /// </summary>
    public class SeriesChartTypeOptionsViewModel : BaseDialogViewModel
    {
        /// <summary>
        /// Names handed to CreateProperty for each flag. Each string equals the name of the public
        /// property that wraps the same field, so keep the two in step when renaming either one.
        /// </summary>
        private const string CanBeRemovedPropertyName = "CanBeRemoved";
        private const string CanBeReplacedPropertyName = "CanBeReplaced";
        private const string CanChangeEndOfLineLabelPropertyName = "CanChangeEndOfLineLabel";
        private const string CanChangeCurrencyPropertyName = "CanChangeCurrency";
        private const string SupportsAdvancedOptionsPropertyName = "SupportsAdvancedOptions";
        private const string CanChangeDrawStylePropertyName = "CanChangeDrawStyle";
        private const string CanBeComparedPropertyName = "CanBeCompared";
        private const string CanChangeLabelPropertyName = "CanChangeLabel";
        private const string CanUseRightClickTransformationsPropertyName = "CanUseRightClickTransformations";
        private const string CanUseInfoLinkPropertyName = "CanUseInfoLink";

        /// <summary>
        /// Backing fields are declared out of order with the properties around them. Each property
        /// reads the field of its own name, e.g. CanChangeDrawStyle just below uses
        /// _canChangeDrawStyle, which is declared near the end of the class.
        /// </summary>
        private readonly ObservableProperty<bool> _canBeRemoved;
        public bool CanChangeDrawStyle
        {
            get { return _canChangeDrawStyle.Value; }
            set { _canChangeDrawStyle.Value = value; }
        }
        private readonly ObservableProperty<bool> _canBeReplaced;
        public bool CanBeRemoved
        {
            get { return _canBeRemoved.Value; }
            set { _canBeRemoved.Value = value; }
        }
        private readonly ObservableProperty<bool> _canChangeEndOfLineLabel;
        public bool CanBeReplaced
        {
            get { return _canBeReplaced.Value; }
            set { _canBeReplaced.Value = value; }
        }

        private readonly ObservableProperty<bool> _canChangeCurrency;
        public bool CanChangeEndOfLineLabel
        {
            get { return _canChangeEndOfLineLabel.Value; }
            set { _canChangeEndOfLineLabel.Value = value; }
        }
        private readonly ObservableProperty<bool> _supportsAdvancedOptions;
        public bool CanChangeCurrency
        {
            get { return _canChangeCurrency.Value; }
            set { _canChangeCurrency.Value = value; }
        }
        public bool SupportsAdvancedOptions
        {
            get { return _supportsAdvancedOptions.Value; }
            set { _supportsAdvancedOptions.Value = value; }
        }
        private readonly ObservableProperty<bool> _canBeCompared;
        public bool CanBeCompared
        {
            get { return _canBeCompared.Value; }
            set { _canBeCompared.Value = value; }
        }
        private readonly ObservableProperty<bool> _canChangeLabel;
        public bool CanChangeLabel
        {
            get { return _canChangeLabel.Value; }
            set { _canChangeLabel.Value = value; }
        }

        private readonly ObservableProperty<bool> _canUseRightClickTransformations;
        public bool CanUseRightClickTransformations
        {
            get { return _canUseRightClickTransformations.Value; }
            set { _canUseRightClickTransformations.Value = value; }
        }
        private readonly ObservableProperty<bool> _canUseInfoLink;
        public bool CanUseInfoLink
        {
            get { return _canUseInfoLink.Value; }
            set { _canUseInfoLink.Value = value; }
        }
        private readonly ObservableProperty<bool> _canChangeDrawStyle;

        /// <summary>
        /// Checkable tree of replacement series, created once in the constructor. Its checked state
        /// becomes the first argument passed to SeriesBehavior in CreateModelObject.
        /// </summary>
        public SeriesSelectorViewModel ValidSeriesReplacements { get; private set; }
        
        /// <summary>
        /// Expects a non-null behavior with AllowableReplacements set, since both are dereferenced
        /// without checks. Every flag starts at the behavior's current value.
        /// </summary>
        public SeriesChartTypeOptionsViewModel(SeriesBehavior behavior, IServiceProvider services) : base(services)
        {
            // Fixed height of 500, independent of the behavior passed in.
            Height = 500;
            _canBeRemoved = CreateProperty<bool>(CanBeRemovedPropertyName, behavior.CanBeRemoved);
            _canBeReplaced = CreateProperty<bool>(CanBeReplacedPropertyName, behavior.CanBeReplaced);
            _canChangeEndOfLineLabel = CreateProperty<bool>(CanChangeEndOfLineLabelPropertyName, behavior.CanChangeEndOfLineLabel);
            _canChangeCurrency = CreateProperty<bool>(CanChangeCurrencyPropertyName, behavior.CanChangeCurrency);
            _supportsAdvancedOptions = CreateProperty<bool>(SupportsAdvancedOptionsPropertyName, behavior.SupportsAdvancedOptions);
            _canChangeDrawStyle = CreateProperty<bool>(CanChangeDrawStylePropertyName, behavior.CanChangeDrawStyle);
            _canBeCompared = CreateProperty<bool>(CanBeComparedPropertyName, behavior.CanBeCompared);
            _canChangeLabel = CreateProperty<bool>(CanChangeLabelPropertyName, behavior.CanChangeLabel);
            _canUseRightClickTransformations = CreateProperty<bool>(CanUseRightClickTransformationsPropertyName, behavior.CanUseRightClickTransformations);
            _canUseInfoLink = CreateProperty<bool>(CanUseInfoLinkPropertyName, behavior.CanUseInfoLink);

            // Passes the stored series ids, expanded submenu identifiers and lookup flag so the
            // selector can precheck matching items and submenus. An empty id set makes the
            // selector check every item.
            ValidSeriesReplacements = new SeriesSelectorViewModel(services, behavior.AllowableReplacements.SeriesIds, behavior.AllowableReplacements.ExpandedSeriesMenus, behavior.AllowableReplacements.CanUseSeriesLookup);
        }

        /// <summary>
        /// Builds a fresh SeriesBehavior rather than changing the one given to the constructor.
        /// Each call returns an independent object reflecting the state at that moment.
        /// </summary>
        public SeriesBehavior CreateModelObject()
        {
            // The flags go in as positional bools, so their order must follow the SeriesBehavior
            // constructor's parameter list, and the compiler cannot catch two swapped flags. The
            // last argument is the constant true whatever the dialog state.
            return new SeriesBehavior(ValidSeriesReplacements.GetSelectedSubset(), CanBeRemoved, CanBeReplaced, CanChangeCurrency, CanChangeEndOfLineLabel, SupportsAdvancedOptions, CanChangeDrawStyle, CanBeCompared, CanChangeLabel, CanUseRightClickTransformations, CanUseInfoLink, true);
        }
    }
}
