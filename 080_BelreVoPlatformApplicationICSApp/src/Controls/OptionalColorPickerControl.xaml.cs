/*
 * Declares the bindable properties of a user control that pairs an on/off switch with a chart
 * color choice; its layout comes from the XAML loaded by InitializeComponent. The defaults for the
 * automatic color, palette, selected color and automatic-color option are read from the matching
 * ChartColorPicker dependency properties when this type's static fields initialize. As a result,
 * leaving one of them unset here gives the same value as leaving it unset on ChartColorPicker.
 * IsColorEnabled and SelectedColor bind two-way by default, so the user's choices flow back to the
 * binding source without Mode=TwoWay in markup.
 */
using BelreVo.Platform.WelleDor.Formatter.Controls;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace BelreVo.Platform.Application.ICS.Application.Controls
{
    /// <summary>
    /// Control for handling chart color selection.
    /// </summary>
    public partial class OptionalColorPickerControl : UserControl
    {
        #region States & Variables

        // Dependency Properties
        public static readonly DependencyProperty LabelProperty = DependencyProperty.Register("Label", typeof(string), typeof(OptionalColorPickerControl), new FrameworkPropertyMetadata(null));
        /// <summary>
        /// Text shown beside the picker; it defaults to null, so nothing is displayed until a
        /// caller sets it.
        /// </summary>
        public string Label
        {
            get { return (string)GetValue(LabelProperty); }
            set { SetValue(LabelProperty, value); }
        }

        public static readonly DependencyProperty IsColorEnabledProperty = DependencyProperty.Register("IsColorEnabled", typeof(bool), typeof(OptionalColorPickerControl), new FrameworkPropertyMetadata(false)
        {
            // Allow binding back to view model
            BindsTwoWayByDefault = true
        });
        /// <summary>
        /// When false the color choice is switched off; the default is false, so a new control
        /// starts with no color applied.
        /// </summary>
        public bool IsColorEnabled
        {
            get { return (bool)GetValue(IsColorEnabledProperty); }
            set { SetValue(IsColorEnabledProperty, value); }
        }

        /// <summary>
        /// The default is copied from ChartColorPicker's own AutomaticColor default, read once at
        /// type load, so the two controls agree unless one is set explicitly.
        /// </summary>
        public static readonly DependencyProperty AutomaticColorProperty = DependencyProperty.Register("AutomaticColor", typeof(Color), typeof(OptionalColorPickerControl), new FrameworkPropertyMetadata(ChartColorPicker.AutomaticColorProperty.DefaultMetadata.DefaultValue));
        public Color AutomaticColor
        {
            get { return (Color)GetValue(AutomaticColorProperty); }
            set { SetValue(AutomaticColorProperty, value); }
        }

        /// <summary>
        /// Starts with ChartColorPicker's default palette, so a caller only needs to bind this to
        /// replace the standard choices.
        /// </summary>
        public static readonly DependencyProperty ColorPaletteProperty = DependencyProperty.Register("ColorPalette", typeof(IEnumerable<ChartColorData>), typeof(OptionalColorPickerControl), new FrameworkPropertyMetadata(ChartColorPicker.ColorPaletteProperty.DefaultMetadata.DefaultValue));
        public IEnumerable<ChartColorData> ColorPalette
        {
            get { return (IEnumerable<ChartColorData>)GetValue(ColorPaletteProperty); }
            set { SetValue(ColorPaletteProperty, value); }
        }

        /// <summary>
        /// The default comes from ChartColorPicker's ColorData property, which is the counterpart
        /// of SelectedColor despite the different name.
        /// </summary>
        public static readonly DependencyProperty SelectedColorProperty = DependencyProperty.Register("SelectedColor", typeof(ChartColorData), typeof(OptionalColorPickerControl), new FrameworkPropertyMetadata(ChartColorPicker.ColorDataProperty.DefaultMetadata.DefaultValue)
        {
            // Allow binding back to view model
            BindsTwoWayByDefault = true
        });
        public ChartColorData SelectedColor
        {
            get { return (ChartColorData)GetValue(SelectedColorProperty); }
            set { SetValue(SelectedColorProperty, value); }
        }
        
        /// <summary>
        /// Mirrors ChartColorPicker's AllowAutomaticColor default, which controls whether the
        /// automatic color may be offered as a choice.
        /// </summary>
        public static readonly DependencyProperty AllowAutomaticColorProperty = DependencyProperty.Register("AllowAutomaticColor", typeof(bool), typeof(OptionalColorPickerControl), new FrameworkPropertyMetadata(ChartColorPicker.AllowAutomaticColorProperty.DefaultMetadata.DefaultValue));
        public bool AllowAutomaticColor
        {
            get { return (bool)GetValue(AllowAutomaticColorProperty); }
            set { SetValue(AllowAutomaticColorProperty, value); }
        }

        #endregion

        #region Constructors

        public OptionalColorPickerControl()
        {
            InitializeComponent();
        }

        #endregion
    }
}
