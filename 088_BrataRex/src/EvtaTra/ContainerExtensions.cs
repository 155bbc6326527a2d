using System;
using System.Windows;
using System.Windows.Media;

namespace EvtaTra.Extensions
{
    /// <summary>
    /// The element of a given type that holds a control: its window, panel or list item.
    /// </summary>
    public static class ContainerExtensions
    {
        /// <summary>The nearest ancestor of type T (visual tree, else logical tree), or null.</summary>
        public static T TryGetContainer<T>(this DependencyObject element) where T : DependencyObject
        {
            var parent = Parent(element);
            while (parent != null && !(parent is T))
            {
                parent = Parent(parent);
            }
            return (T)parent;
        }

        /// <summary>The nearest ancestor of type T; throws when there is none.</summary>
        public static T GetContainer<T>(this DependencyObject element) where T : DependencyObject
        {
            return element.TryGetContainer<T>() ?? throw new InvalidOperationException("No " + typeof(T).Name + " holds the element.");
        }

        private static DependencyObject Parent(DependencyObject element)
        {
            var visual = element is Visual ? VisualTreeHelper.GetParent(element) : null;
            return visual ?? LogicalTreeHelper.GetParent(element);
        }
    }
}
