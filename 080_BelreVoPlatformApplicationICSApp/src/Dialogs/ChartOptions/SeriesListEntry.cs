/*
 * One row of a per-series option list. It holds the plot number and series description, bound from
 * the proxies, plus a string form of one series property made by the given transformation.
 * SelectedOption holds the pending choice: it starts from the property's current string and is
 * overwritten whenever that property changes on the series. Nothing here writes the choice back;
 * callers read SelectedOption when they apply it.
 */
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using System;
using System.Collections.Generic;

namespace BelreVo.Platform.Application.ICS.Application.Dialogs.ChartOptions
{
    internal class SeriesListEntry<T> : ObservableObject
    {
        public int Index { get; private set; }

        readonly BoundProperty<int> _plotNumber;
        public int PlotNumber
        {
            get { return _plotNumber.Value; }
        }

        readonly BoundProperty<string> _seriesDescription;
        public string SeriesDescription
        {
            get { return _seriesDescription.Value; }
        }

        readonly IEnumerable<string> _selectionOptions;
        public IEnumerable<string> SelectionOptions
        {
            get { return _selectionOptions; }
        }

        readonly TransformedProperty<T, string> _selectionOption;
        /// <summary>
        /// Pending choice, kept apart from _selectionOption so that edits do not touch the series
        /// until they are applied.
        /// </summary>
        string _selectedOptionRaw;
        public string SelectedOption
        {
            get
            {
                return _selectedOptionRaw;
            }
            set
            {
                // Null or empty is ignored, and setting raises no change notification; only
                // updates coming from the series notify.
                if (string.IsNullOrEmpty(value))
                {
                    return;
                }

                _selectedOptionRaw = value;
            }
        }

        public bool IsEnabled { get; private set; }

        public SeriesListEntry(
            PlotProxy plotProxy,
            SeriesProxy seriesProxy,
            string selectionPropertyName,
            Func<T, string> transformation,
            IEnumerable<string> selectionOptions,
            int index,
            bool isEnabled)
        {
            _plotNumber = BindProperty<int>("PlotNumber", plotProxy);
            _seriesDescription = BindProperty<string>(ICS_Series.DescriptionPropertyName, seriesProxy);
            _selectionOption = TransformProperty(
                selectionPropertyName,
                seriesProxy,
                transformation);

            _selectedOptionRaw = _selectionOption.Value;

            // A change on the series replaces any unapplied choice and notifies bindings.
            _selectionOption.ValueChanged += (sender, args) =>
                {
                    _selectedOptionRaw = args.NewValue;
                    OnPropertyChanged(nameof(SelectedOption));
                };

            _selectionOptions = selectionOptions;

            Index = index;

            IsEnabled = isEnabled;
        }

        /// <summary>
        /// Same as the full constructor, with isEnabled set to true.
        /// </summary>
        public SeriesListEntry(
        PlotProxy plotProxy,
        SeriesProxy seriesProxy,
        string selectionPropertyName,
        Func<T, string> transformation,
        IEnumerable<string> selectionOptions,
        int index)
        :
        this(plotProxy, seriesProxy, selectionPropertyName, transformation, selectionOptions, index, true)
        {
        }
    }
}
