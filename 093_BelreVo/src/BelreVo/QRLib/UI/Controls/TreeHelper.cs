/*
 * Walks the descendants of an element depth-first, parents before their children, and lazily
 * yields each one of type T as the caller enumerates.
 */
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace BelreVo.QRLib.UI.Controls
{
    internal class TreeHelper
    {
        public static IEnumerable<T> FindChildren<T> (DependencyObject source) where T : DependencyObject
        {
            if (source != null)
            {
                foreach ( DependencyObject childObject in GetChildObjects(source) )
                {
                    if (childObject is T)
                    {
                        yield return (T)childObject;
                    }
                    // Recursion continues below a match too, so nested matches come after their
                    // ancestor. A null source yields nothing.
                    foreach ( T child in FindChildren<T>(childObject))
                    {
                        yield return child;
                    }
                }
            }
            yield break;
        }

        public static IEnumerable<DependencyObject> GetChildObjects(DependencyObject parent)
        {
            if (parent == null) yield break;

            // Framework and content elements are walked through the logical tree, skipping
            // children that are not DependencyObjects, such as plain strings. Any other object is
            // walked through the visual tree.
            if (parent is ContentElement || parent is FrameworkElement )
            {
                foreach (object child in LogicalTreeHelper.GetChildren(parent))
                {
                    if (child is DependencyObject)
                        yield return (DependencyObject)child;
                }
            }
            else
            {
                int count = VisualTreeHelper.GetChildrenCount(parent);
                for (int i = 0; i < count; i++)
                {
                    yield return VisualTreeHelper.GetChild(parent, i);
                }
            }
        }
    }
}
