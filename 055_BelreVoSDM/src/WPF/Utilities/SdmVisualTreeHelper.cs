/*
 * Walks WPF element trees up and down, mixing the logical and visual trees. Going up,
 * GetParentObject prefers the logical parent and falls back to the visual parent, and
 * TryFindParent repeats it to reach the nearest ancestor of a given type. Going down,
 * GetChildObjects uses the logical tree for framework and content elements and the visual tree for
 * everything else. FindChildren builds on it to yield every matching descendant lazily, while
 * FindVisualChildByName searches the visual tree only.
 */
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace BelreVo.SDM.WPF.Utilities
{
    public static class SdmVisualTreeHelper
    {
        #region Visual Tree Hierarchy Searching

        /// <summary>
        ///     For UIElements only. logical behaviours will be different
        /// </summary>
        public static T TryFindParent<T>(this DependencyObject child)
            where T : DependencyObject
        {
            // Starts from the parent, so the child itself is never returned even if it is a T;
            // recursion stops at the first match or when no parent is left.
            var parentObject = child.GetParentObject();

            if (parentObject == null)
            {
                return null;
            }

            if (parentObject is T parent)
            {
                return parent;
            }

            return parentObject.TryFindParent<T>();
        }

        /// <summary>
        ///     Returns the parent object this object.
        /// </summary>
        public static DependencyObject GetParentObject(this DependencyObject child)
        {
            if (child == null)
            {
                return null;
            }

            // Content and framework elements try their logical parent first; any other object goes
            // straight to the visual parent.
            switch (child)
            {
                case ContentElement contentElement:
                {
                    var parent = ContentOperations.GetParent(contentElement);

                    if (parent != null)
                    {
                        return parent;
                    }

                    // A content element with neither a content parent nor a logical parent returns
                    // null here and never reaches the visual lookup.
                    return (contentElement as FrameworkContentElement)?.Parent;
                }

                case FrameworkElement frameworkElement:
                {
                    var parent = frameworkElement.Parent;

                    if (parent != null)
                    {
                        return parent;
                    }

                    // There is no logical parent, as for a template part, so the visual parent is
                    // tried.
                    break;
                }
            }
            
            return VisualTreeHelper.GetParent(child);
        }

        public static T FindVisualChildByName<T>(DependencyObject parent, string name) where T : DependencyObject
        {
            // Depth-first and pre-order over the visual tree: each child is checked before its own
            // descendants.
            for (int i = 0; i < VisualTreeHelper.GetChildrenCount(parent); i++)
            {
                var child = VisualTreeHelper.GetChild(parent, i);
                string controlName = child.GetValue(FrameworkElement.NameProperty) as string;
                if (controlName == name)
                {
                    // A name match ends the search even when that element is not a T, and then
                    // null is returned without looking further.
                    return child as T;
                }
                else
                {
                    T result = FindVisualChildByName<T>(child, name);
                    if (result != null)
                        return result;
                }
            }
            return null;
        }

        /// <summary>
        /// Lazy, depth-first and pre-order; a matching child is yielded and its own descendants are
        /// still searched, so nested matches are all returned.
        /// </summary>
        public static IEnumerable<T> FindChildren<T>(this DependencyObject source) where T : DependencyObject
        {
            if (source != null)
            {
                var children = source.GetChildObjects();

                foreach (DependencyObject child in children)
                {
                    if (child != null && child is T)
                    {
                        yield return (T)child;
                    }

                    foreach (T descendant in FindChildren<T>(child))
                    {
                        yield return descendant;
                    }
                }
            }
        }

        /// <summary>
        ///     This method is an alternative to WPF's
        ///     <see cref="VisualTreeHelper.GetChild" /> method, which also
        ///     supports content elements. Do note, that for content elements,
        ///     this method falls back to the logical tree of the element.
        /// </summary>
        public static IEnumerable<DependencyObject> GetChildObjects(this DependencyObject parent)
        {
            if (parent == null)
            {
                yield break;
            }

            // Framework elements follow the logical tree here, so their template-generated parts
            // are not listed.
            if (parent is ContentElement || parent is FrameworkElement)
            {
                //
                // Use the logical tree for content / framework elements
                //
                foreach (object obj in LogicalTreeHelper.GetChildren(parent))
                {
                    // Logical children can be plain objects such as strings, and only dependency
                    // objects are passed on.
                    if (obj is DependencyObject dependencyObject)
                    {
                        yield return dependencyObject;
                    }
                }
            }
            else
            {
                //
                // Use the visual tree per default
                //
                int count = VisualTreeHelper.GetChildrenCount(parent);

                for (int i = 0; i < count; i++)
                {
                    yield return VisualTreeHelper.GetChild(parent, i);
                }
            }
        }

        #endregion
    }
}
