/*
 * Declares four attached boolean flags that a view can set in XAML or in code on any
 * DependencyObject, each with the static Get/Set pair that WPF expects for an attached property.
 * Every flag is false until set. The class holds no state of its own: each value lives on the
 * element it is set on. No flag is registered with a change callback, so setting one only stores
 * it, and nothing in this class reacts to it.
 */
using System.Windows;

namespace EvtaTra.Utilities.VBControlExtender
{
    /// <summary>
    /// Switches a control on a window hosted in PowerPoint to the compatible behaviour its view asks for
    /// (extended layout, control events, key handling); the views set these flags on their spinners.
    /// </summary>
    public static class PowerPointCompatibilityExtender
    {
        /// <summary>
        /// WPF registers this under the name EnableExtendedLayoutCompatibility with this class as
        /// owner. XAML finds the accessors by that name, so renaming the string without renaming
        /// the Get/Set methods breaks markup use.
        /// </summary>
        public static readonly DependencyProperty EnableExtendedLayoutCompatibilityProperty = DependencyProperty.RegisterAttached(
            "EnableExtendedLayoutCompatibility", typeof(bool), typeof(PowerPointCompatibilityExtender), new PropertyMetadata(false));

        /// <summary>
        /// Like the other flags, it defaults to false through its PropertyMetadata, with no
        /// coercion or validation.
        /// </summary>
        public static readonly DependencyProperty EnableControlEventsProperty = DependencyProperty.RegisterAttached(
            "EnableControlEvents", typeof(bool), typeof(PowerPointCompatibilityExtender), new PropertyMetadata(false));

        public static readonly DependencyProperty SuppressDefaultKeyHandlingProperty = DependencyProperty.RegisterAttached(
            "SuppressDefaultKeyHandling", typeof(bool), typeof(PowerPointCompatibilityExtender), new PropertyMetadata(false));

        public static readonly DependencyProperty PropagateKeyDownProperty = DependencyProperty.RegisterAttached(
            "PropagateKeyDown", typeof(bool), typeof(PowerPointCompatibilityExtender), new PropertyMetadata(false));

        /// <summary>
        /// The cast to bool cannot fail on an element that never set the flag, because GetValue
        /// then returns the metadata default, false.
        /// </summary>
        public static bool GetEnableExtendedLayoutCompatibility(DependencyObject element) => (bool)element.GetValue(EnableExtendedLayoutCompatibilityProperty);
        /// <summary>
        /// SetValue stores the value on the element itself, so two elements carry independent
        /// flags.
        /// </summary>
        public static void SetEnableExtendedLayoutCompatibility(DependencyObject element, bool value) => element.SetValue(EnableExtendedLayoutCompatibilityProperty, value);
        public static bool GetEnableControlEvents(DependencyObject element) => (bool)element.GetValue(EnableControlEventsProperty);
        public static void SetEnableControlEvents(DependencyObject element, bool value) => element.SetValue(EnableControlEventsProperty, value);
        public static bool GetSuppressDefaultKeyHandling(DependencyObject element) => (bool)element.GetValue(SuppressDefaultKeyHandlingProperty);
        public static void SetSuppressDefaultKeyHandling(DependencyObject element, bool value) => element.SetValue(SuppressDefaultKeyHandlingProperty, value);
        public static bool GetPropagateKeyDown(DependencyObject element) => (bool)element.GetValue(PropagateKeyDownProperty);
        public static void SetPropagateKeyDown(DependencyObject element, bool value) => element.SetValue(PropagateKeyDownProperty, value);
    }
}
