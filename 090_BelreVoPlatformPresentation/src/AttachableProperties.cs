/*
 * Declares attached dependency properties that styles and templates can set and read.
 * HintTextService carries a hint string, an enabled flag and a visibility for controls such as
 * TextBox. DropDownStyleHelper carries two Style values for a dropdown's popup and border. Both
 * classes only store values through Get/Set accessor pairs and register no change callbacks, so
 * any visual effect comes from whatever reads the properties.
 */
namespace BelreVo.Platform.Presentation
{
    using System.Windows;
    using System.Windows.Controls;

    /// <summary>
    /// Provides attached dependency properties for setting a hinttext
    /// on a control such as TextBox or ComboBox.
    /// </summary>
    public static class HintTextService
    {
        /// <summary>
        /// The Inherits option makes a value set on a container flow down to its descendants.
        /// Elements with no value in their ancestry read an empty string.
        /// </summary>
        public static readonly DependencyProperty HintTextProperty = 
            DependencyProperty.RegisterAttached(
                "HintText",
                typeof(string),
                typeof(HintTextService),
                new FrameworkPropertyMetadata(
                    string.Empty, 
                    FrameworkPropertyMetadataOptions.Inherits));

        /// <summary>
        /// Inheritable and true by default, so hints count as enabled unless an element or one of
        /// its ancestors sets false.
        /// </summary>
        public static readonly DependencyProperty IsEnabledProperty =
            DependencyProperty.RegisterAttached(
                "IsEnabled", 
                typeof(bool), 
                typeof(HintTextService),
                new FrameworkPropertyMetadata(
                    true, 
                    FrameworkPropertyMetadataOptions.Inherits));

        /// <summary>
        /// Starts as Hidden and is inheritable. Nothing in this class changes it, so it changes
        /// only when something sets it.
        /// </summary>
        public static readonly DependencyProperty VisibilityProperty =
            DependencyProperty.RegisterAttached(
                "Visibility",
                typeof(Visibility),
                typeof(HintTextService),
                new FrameworkPropertyMetadata(
                    Visibility.Hidden,
                    FrameworkPropertyMetadataOptions.Inherits));

        public static string GetHintText(DependencyObject d)
        {
            return (string)d.GetValue(HintTextProperty);
        }

        public static void SetHintText(DependencyObject d, string value)
        {
            d.SetValue(HintTextProperty, value);
        }

        public static bool GetIsEnabled(DependencyObject d)
        {
            return (bool)d.GetValue(IsEnabledProperty);
        }

        public static void SetIsEnabled(DependencyObject d, bool value)
        {
            d.SetValue(IsEnabledProperty, value);
        }

        public static Visibility GetVisibility(DependencyObject d)
        {
            return (Visibility)d.GetValue(VisibilityProperty);
        }

        public static void SetVisibility(DependencyObject d, Visibility value)
        {
            d.SetValue(VisibilityProperty, value);
        }
    }

    /// <summary>
    /// Provides attached dependency properties for customizing a dropdown'sstyle such as
    /// setting margins, borders, shadows etc.
    /// </summary>
    public static class DropDownStyleHelper
    {
        /// <summary>
        /// Not inheritable. It reads null unless it is set on the element itself.
        /// </summary>
        public static readonly DependencyProperty DropDownPopupStyleProperty = 
            DependencyProperty.RegisterAttached(
            "DropDownPopupStyle",
            typeof(Style),
            typeof(DropDownStyleHelper),
            new FrameworkPropertyMetadata(null));

        /// <summary>
        /// Like the popup style, this is per element, not inherited, and null by default.
        /// </summary>
        public static readonly DependencyProperty DropDownBorderStyleProperty = 
            DependencyProperty.RegisterAttached(
            "DropDownBorderStyle",
            typeof(Style),
            typeof(DropDownStyleHelper),
            new FrameworkPropertyMetadata(null));

        public static Style GetDropDownPopupStyle(DependencyObject d)
        {
            return (Style)d.GetValue(DropDownPopupStyleProperty);
        }

        public static void SetDropDownPopupStyle(DependencyObject d, Style value)
        {
            d.SetValue(DropDownPopupStyleProperty, value);
        }

        public static Style GetDropDownBorderStyle(DependencyObject d)
        {
            return (Style)d.GetValue(DropDownBorderStyleProperty);
        }

        public static void SetDropDownBorderStyle(DependencyObject d, Style value)
        {
            d.SetValue(DropDownBorderStyleProperty, value);
        }
    }
}
