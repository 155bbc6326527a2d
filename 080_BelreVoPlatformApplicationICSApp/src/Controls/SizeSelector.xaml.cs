/*
 * Lets the user edit a PhysicalSize as separate width, height, unit and aspect-lock values, each
 * held in a private dependency property. Every edit to one of these parts is folded back into the
 * public two-way Value. A change to Value fans out into the parts, and a change to any part
 * rebuilds Value. The _isMultiStepUpdateInProgress flag marks stretches where this code itself
 * writes several parts. While it is set, the part callbacks return early instead of rebuilding
 * Value from a half-updated state. When the aspect ratio is locked, editing width or height
 * recomputes the other one from _aspectRatio.
 */
using BelreVo.Platform.Application.ICS.Core;
using Microsoft.Windows.Controls;
using System;
using System.Diagnostics.CodeAnalysis;
using System.Windows;
using System.Windows.Controls;

namespace BelreVo.Platform.Application.ICS.Application.Controls
{
    /// <summary>
    /// Interaction logic for SizeSelector.xaml
    /// </summary>
    public partial class SizeSelector : UserControl
    {
        #region Fields

        /// <summary>
        /// 640 x 480 pixels with the lock off. It is the registration default for Value and also
        /// what CoerceValue substitutes for a null size.
        /// </summary>
        private static readonly PhysicalSize DefaultSize = new PhysicalSize(640M, 480M, LengthUnit.Pixels, false);
        /// <summary>
        /// Width divided by height. It is only captured while both are nonzero, because locking is
        /// refused whenever either one is zero.
        /// </summary>
        private decimal _aspectRatio;
        /// <summary>
        /// Set while one callback writes several parts in a row; the part callbacks check it and
        /// return early.
        /// </summary>
        private bool _isMultiStepUpdateInProgress;

        [SuppressMessage("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")]
        internal DecimalUpDown _widthSelector;
        [SuppressMessage("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")]
        internal DecimalUpDown _heightSelector;
        [SuppressMessage("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")]
        internal ComboBox _unitSelector;
        [SuppressMessage("Microsoft.Performance", "CA1823:AvoidUnusedPrivateFields")]
        internal CheckBox _lockAspectRatioSelector;

        #endregion

        #region Public Properties

        /// <summary>
        /// Assigning Value from inside a part callback re-enters OnValueChanged, which writes the
        /// same parts back under the flag.
        /// </summary>
        public static readonly DependencyProperty ValueProperty = DependencyProperty.Register(nameof(Value),
            typeof(PhysicalSize), typeof(SizeSelector), new FrameworkPropertyMetadata(DefaultSize,
            FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
            (d, e) => ((SizeSelector)d).OnValueChanged(e),
            (d, v) => ((SizeSelector)d).CoerceValue(v)));

        public PhysicalSize Value
        {
            get => (PhysicalSize)GetValue(ValueProperty);
            set => SetValue(ValueProperty, value);
        }

        private static readonly DependencyProperty WidthValueProperty =
            DependencyProperty.Register(nameof(WidthValue), typeof(decimal),
            typeof(SizeSelector), new FrameworkPropertyMetadata(DefaultSize.Width,
            FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
            (d, e) => ((SizeSelector)d).OnWidthValueChanged(e),
            (d, v) => ((SizeSelector)d).CoerceLength(v)));

        private decimal WidthValue
        {
            get => (decimal)GetValue(WidthValueProperty);
            set => SetValue(WidthValueProperty, value);
        }

        private static readonly DependencyProperty HeightValueProperty =
            DependencyProperty.Register(nameof(HeightValue), typeof(decimal),
            typeof(SizeSelector), new FrameworkPropertyMetadata(DefaultSize.Height,
            FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
            (d, e) => ((SizeSelector)d).OnHeightValueChanged(e),
            (d, v) => ((SizeSelector)d).CoerceLength(v)));

        private decimal HeightValue
        {
            get => (decimal)GetValue(HeightValueProperty);
            set => SetValue(HeightValueProperty, value);
        }

        private static readonly DependencyProperty UnitProperty = DependencyProperty.Register(nameof(Unit),
            typeof(LengthUnit), typeof(SizeSelector), new FrameworkPropertyMetadata(DefaultSize.Unit,
            FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
            (d, e) => ((SizeSelector)d).OnUnitChanged(e),
            (d, v) => ((SizeSelector)d).CoerceUnit(v)));

        private LengthUnit Unit
        {
            get => (LengthUnit)GetValue(UnitProperty);
            set => SetValue(UnitProperty, value);
        }

        private static readonly DependencyProperty IsAspectRatioLockedProperty =
            DependencyProperty.Register(nameof(IsAspectRatioLocked), typeof(bool),
            typeof(SizeSelector), new FrameworkPropertyMetadata(DefaultSize.IsAspectRatioLocked,
            FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
            (d, e) => ((SizeSelector)d).OnIsAspectRatioLockedChanged(e),
            (d, v) => ((SizeSelector)d).CoerceIsAspectRatioLocked(v)));

        private bool IsAspectRatioLocked
        {
            get => (bool)GetValue(IsAspectRatioLockedProperty);
            set => SetValue(IsAspectRatioLockedProperty, value);
        }

        #endregion

        #region Constructors

        public SizeSelector()
        {
            InitializeComponent();
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Unit is written first because CoerceLength reads Unit. That way the width and height
        /// written next are rounded according to the new unit, not the old one.
        /// </summary>
        private void OnValueChanged(DependencyPropertyChangedEventArgs e)
        {
            var value = (PhysicalSize)e.NewValue;
            _isMultiStepUpdateInProgress = true;
            Unit = value.Unit;
            WidthValue = value.Width;
            HeightValue = value.Height;
            // The lock is only kept when both lengths are nonzero, which protects the division on
            // the next lines from a zero height.
            IsAspectRatioLocked = HeightValue != 0 && WidthValue != 0 && value.IsAspectRatioLocked;
            if (IsAspectRatioLocked)
            {
                _aspectRatio = WidthValue / HeightValue;
            }
            _isMultiStepUpdateInProgress = false;
        }

        private object CoerceValue(object value) => value as PhysicalSize ?? DefaultSize;

        /// <summary>
        /// With the lock on, a width change drives the height. For example, at a ratio of 640/480,
        /// setting the width to 800 makes the height 800 / 1.333… = 600, and then the combined
        /// Value is published.
        /// </summary>
        private void OnWidthValueChanged(DependencyPropertyChangedEventArgs e)
        {
            if (_isMultiStepUpdateInProgress)
            {
                return;
            }
            
            var oldValue = (decimal)e.OldValue;
            var newValue = (decimal)e.NewValue;
            if (IsAspectRatioLocked && oldValue != newValue)
            {
                _isMultiStepUpdateInProgress = true;
                // The flag stops OnHeightValueChanged from recomputing the width back from this
                // height and from publishing Value a second time.
                HeightValue = newValue / _aspectRatio;
                _isMultiStepUpdateInProgress = false;
            }
            // Because this Value differs from the previous one, OnValueChanged runs and recaptures
            // _aspectRatio from the new, possibly rounded, width and height.
            Value = new PhysicalSize(WidthValue, HeightValue, Unit, IsAspectRatioLocked);
        }

        /// <summary>
        /// This mirrors OnWidthValueChanged, but multiplies by the ratio instead of dividing.
        /// </summary>
        private void OnHeightValueChanged(DependencyPropertyChangedEventArgs e)
        {
            if (_isMultiStepUpdateInProgress)
            {
                return;
            }

            var oldValue = (decimal)e.OldValue;
            var newValue = (decimal)e.NewValue;
            if (IsAspectRatioLocked && oldValue != newValue)
            {
                _isMultiStepUpdateInProgress = true;
                WidthValue = newValue * _aspectRatio;
                _isMultiStepUpdateInProgress = false;
            }
            Value = new PhysicalSize(WidthValue, HeightValue, Unit, IsAspectRatioLocked);
        }

        /// <summary>
        /// In an integral unit, Math.Round on a decimal rounds half to even, so 600.5 becomes 600
        /// and 601.5 becomes 602. Other units keep the fraction.
        /// </summary>
        private object CoerceLength(object value)
        {
            var length = (decimal)value;
            return Unit.IsIntegral ? Math.Round(length) : length;
        }

        /// <summary>
        /// Both lengths are converted from the old unit to the new one under the flag, so the
        /// locked ratio cannot rewrite one side while the other is still in the old unit. Unit
        /// already holds the new value here, so the converted lengths are rounded according to the
        /// new unit.
        /// </summary>
        private void OnUnitChanged(DependencyPropertyChangedEventArgs e)
        {
            if (_isMultiStepUpdateInProgress)
            {
                return;
            }

            var from = (LengthUnit)e.OldValue;
            var to = (LengthUnit)e.NewValue;
            _isMultiStepUpdateInProgress = true;
            HeightValue = from.ConvertTo(HeightValue, to);
            WidthValue = from.ConvertTo(WidthValue, to);
            _isMultiStepUpdateInProgress = false;
            Value = new PhysicalSize(WidthValue, HeightValue, Unit, IsAspectRatioLocked);
        }

        /// <summary>
        /// A null unit is replaced with pixels, so Unit.IsIntegral and ConvertTo never run on null.
        /// </summary>
        private object CoerceUnit(object value) => value as LengthUnit ?? LengthUnit.Pixels;

        /// <summary>
        /// The ratio is captured only on an off-to-on transition. CoerceIsAspectRatioLocked has
        /// already refused true when either length is zero, so the division cannot hit a zero
        /// height.
        /// </summary>
        private void OnIsAspectRatioLockedChanged(DependencyPropertyChangedEventArgs e)
        {
            if (_isMultiStepUpdateInProgress)
            {
                return;
            }

            var oldValue = (bool)e.OldValue;
            var newValue = (bool)e.NewValue;
            if (!oldValue && newValue)
            {
                _aspectRatio = WidthValue / HeightValue;
            }
            Value = new PhysicalSize(WidthValue, HeightValue, Unit, IsAspectRatioLocked);
        }

        /// <summary>
        /// Locking is refused while either length is zero, because the ratio could not be captured
        /// or used without dividing by zero.
        /// </summary>
        private object CoerceIsAspectRatioLocked(object value) =>
            (bool)value && HeightValue != 0.0M && WidthValue != 0.0M;

        #endregion
    }
}
