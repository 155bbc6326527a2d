/*
 * Helpers that walk WPF logical and visual trees, either upward to find the nearest ancestor of a
 * type or downward to list every descendant of a type. Parent searches start at the parent, so the
 * object itself is never returned. They return null when nothing matches or the input is null.
 */
namespace BelreVo.Platform.Presentation
{
    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.Windows;
    using System.Windows.Media;
    using System.Windows.Controls;

    internal static class WpfTreeTraversal
    {
        public static T FindLogicalParent<T>(DependencyObject obj) where T : DependencyObject
        {
            if (obj == null)
            {
                return null;
            }

            DependencyObject parent = obj;
            while (parent != null)
            {
                parent = LogicalTreeHelper.GetParent(parent);
                if (parent is T)
                {
                    return (T)parent;
                }
            }

            return null;
        }

        public static T FindVisualParent<T>(DependencyObject obj) where T : DependencyObject
        {
            if (obj == null)
            {
                return null;
            }

            var parent = obj;
            while (parent != null)
            {
                parent = VisualTreeHelper.GetParent(parent);
                if (parent is T)
                {
                    return (T)parent;
                }
            }
            return null;
        }

        /// <summary>
        /// Yields matches depth first, each node before its own descendants. Because this is an
        /// iterator, the null check only throws once enumeration begins.
        /// </summary>
        public static IEnumerable<T> GetVisualChildren<T>(DependencyObject obj) where T : DependencyObject
        {
            if (obj == null)
                throw new ArgumentException("Don't give me null");

            var numVisualChildren = VisualTreeHelper.GetChildrenCount(obj);
            for (int i = 0; i < numVisualChildren; i++)
            {
                var child = VisualTreeHelper.GetChild(obj, i);
                if (child is T)
                    yield return (T)child;

                // Recursion continues after a match, so matches nested inside a matching element
                // are also returned.
                foreach (var c in GetVisualChildren<T>(child))
                    yield return c;
            }
        }

        public static IEnumerable<T> GetLogicalChildren<T>(DependencyObject obj) where T : DependencyObject
        {
            if (obj == null)
                throw new ArgumentException("Don't give me null");

            var e = LogicalTreeHelper.GetChildren(obj);
            foreach (var child in e)
            {
                if (child is T)
                    yield return (T)child;

                // Logical children can be plain objects such as strings. They are skipped, since T
                // must be a DependencyObject, and they are never descended into.
                var childObject = child as DependencyObject;
                if (childObject == null)
                    continue;

                foreach (var c in GetLogicalChildren<T>(childObject))
                    yield return c;
            }
        }
    }
}
