using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace EvtaTra.Utilities.ExtensionMethods
{
	/// <summary>
	/// Extensions to add functionality to VisualTreeHelper
	/// </summary>
    public static class TLVisualTreeHelper
    {
        /// <summary>
        /// Finds a parent of a given item on the visual tree.
        /// </summary>
        /// <typeparam name="T">The type of the queried item.</typeparam>
        /// <param name="child">A direct or indirect child of the queried item.</param>
        /// <returns>The first parent item that matches the submitted type parameter. 
        /// If not matching item can be found, 
        /// a null reference is being returned.</returns>
        public static T TryFindParent<T>(this DependencyObject child)
           where T : DependencyObject
        {
            //get parent item
            DependencyObject parentObject = child.GetParentObject();

            //we've reached the end of the tree
            if (parentObject == null)
            {
                // Reaching the root without a match ends the search, so callers get null rather
                // than an exception.
                return null;
            }

            //check if the parent matches the type we're looking for
            T parent = parentObject as T;
            // The nearest ancestor of type T wins; ancestors further up are never examined once
            // one matches.
            if (parent != null)
            {
                return parent;
            }
            else
            {
                //use recursion to proceed with next level
                return TryFindParent<T>(parentObject);
            }
        }


        /// <summary>
        /// This method is an alternative to WPF's 
        /// <see cref="VisualTreeHelper.GetParent"/> method, which also 
        /// supports content elements. Do note, that for content element, 
        /// this method falls back to the logical tree of the element!
        /// </summary>
        /// <param name="child">The item to be processed.</param>
        /// <returns>The submitted item's parent, if available. Otherwise 
        /// null.</returns>
        public static DependencyObject GetParentObject(this DependencyObject child)
        {
            // A null child yields null, so TryFindParent on a null element also returns null.
            if (child == null) return null;

            //handle content elements separately
            ContentElement contentElement = child as ContentElement;
            // Content elements are not visuals, so VisualTreeHelper.GetParent would throw for
            // them; they are resolved through content and logical parents instead.
            if (contentElement != null)
            {
                DependencyObject parent = ContentOperations.GetParent(contentElement);
                if (parent != null) return parent;

                // A content element with no content parent falls back to its logical parent, which
                // may itself be null.
                FrameworkContentElement fce = contentElement as FrameworkContentElement;
                return fce != null ? fce.Parent : null;
            }

            //also try searching for parent in framework elements (such as DockPanel, etc)
            FrameworkElement frameworkElement = child as FrameworkElement;
            // The logical parent is tried first for framework elements, so elements inside
            // templates still climb through their visual parent when no logical one is set.
            if (frameworkElement != null)
            {
                DependencyObject parent = frameworkElement.Parent;
                if (parent != null) return parent;
            }

            //if it's not a ContentElement/FrameworkElement, rely on VisualTreeHelper
            return VisualTreeHelper.GetParent(child);
        }

        /// <summary>
        /// Search visual tree for a child with the given name, and return it as type T.
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="parent">Parent object to search</param>
        /// <param name="name">Name of the child to find</param>
        /// <returns>First child with the given name, if it is of type T; otherwise null</returns>
        public static T TryFindVisualChildByName<T>(this DependencyObject parent, string name) where T : DependencyObject
        {
            // The search is depth-first, finishing each child's subtree before the next sibling,
            // so the first match in that order is returned.
            for (int i = 0; i < VisualTreeHelper.GetChildrenCount(parent); i++)
            {
                DependencyObject child = VisualTreeHelper.GetChild(parent, i);
                if (child.GetValue(FrameworkElement.NameProperty) as string == name)
                {
                    // A name match of the wrong type returns null at once instead of searching on
                    // for another element with that name.
                    return child as T;
                }

                // The child count is read again on each pass, and the recursion goes through
                // visuals only, so logical-only children are not reached.
                T grandChild = child.TryFindVisualChildByName<T>(name);
                if (grandChild != null)
                {
                    return grandChild;
                }
            }

            return null;
        }

        /// <summary>
        /// Analyzes both visual and logical tree in order to find all elements of a given 
        /// type that are descendants of the <paramref name="source"/> item.
        /// </summary>
        /// <typeparam name="T">The type of the queried items.</typeparam>
        /// <param name="source">The root element that marks the source of the search. If the 
        /// source is already of the requested type, it will not be included in the result.</param>
        /// <returns>All descendants of <paramref name="source"/> that match the requested type.</returns>
        public static IEnumerable<T> FindChildren<T>(this DependencyObject source) where T : DependencyObject
        {
            if (source != null)
            {
                // Children come from GetChildObjects, which mixes logical and visual trees, so
                // results can include elements that a visual-only search would miss.
                var childs = GetChildObjects(source);
                foreach (DependencyObject child in childs)
                {
                    //analyze if children match the requested type
                    if (child != null && child is T t)
                    {
                        // A match is yielded and its descendants are still searched, so nested
                        // elements of type T are all returned.
                        yield return t;
                    }

                    //recurse tree
                    foreach (T descendant in FindChildren<T>(child))
                    {
                        yield return descendant;
                    }
                }
            }
        }
        /// <summary>
        /// This method is an alternative to WPF's
        /// <see cref="VisualTreeHelper.GetChild"/> method, which also
        /// supports content elements. Keep in mind that for content elements,
        /// this method falls back to the logical tree of the element.
        /// </summary>
        /// <param name="parent">The item to be processed.</param>
        /// <returns>The submitted item's child elements, if available.</returns>
        public static IEnumerable<DependencyObject> GetChildObjects(this DependencyObject parent)
        {
            if (parent is null)
            {
                yield break;
            }

            // Framework and content elements list only their logical children here; template parts
            // that exist only in the visual tree are not visited.
            if (parent is ContentElement || parent is FrameworkElement)
            {
                // use the logical tree for content / framework elements
                foreach (object obj in LogicalTreeHelper.GetChildren(parent))
                {
					// Logical children can be plain objects such as strings, and only dependency
					// objects are passed on.
					if (obj is DependencyObject dependencyObject)
						yield return dependencyObject;
                }
            }
            else
            {
                // use the visual tree for elements belonging to a visual tree
                int count = VisualTreeHelper.GetChildrenCount(parent);
                for (int currentChildIndex = 0; currentChildIndex < count; ++currentChildIndex)
                {
                    yield return VisualTreeHelper.GetChild(parent, currentChildIndex);
                }
            }
        }
        /// <summary>
        /// Finds an item in the visual tree by analyzing a coordinate
        /// given in relation to the queried item's parent.
        /// </summary>
        /// <typeparam name="T">The item to look for.</typeparam>
        /// <param name="reference">The reference element. This is the parent of 
        /// the requested child item.</param>
        /// <param name="point">The relative coordinate.</param>
        /// <returns>The item that has been found. If no matching item is available, 
        /// a null reference is being returned.</returns>
        public static T TryFindFromPoint<T>(this UIElement reference, Point point)
           where T : DependencyObject
        {
            // The hit test returns the topmost visual at the point, which is often a border or
            // text block inside the wanted control, hence the parent walk below.
            DependencyObject element = VisualTreeHelper.HitTest(reference, point)?.VisualHit;

            if (element == null)
            {
                return null;
            }
            else if (element is T result)
            {
                return result;
            }
            else
            {
                return TryFindParent<T>(element);
            }
        }


        /// <summary>
        /// Search visual tree for a child of a given object, and return the first child of type T, 
        /// if it exists.
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="obj">Parent object to search</param>
        /// <returns>First child of type T, if exists; otherwise null</returns>
        public static T TryFindVisualChild<T>(this DependencyObject obj) where T : DependencyObject
        {
            // For a null obj, VisualTreeHelper throws here; this method does no null check of its
            // own.
            int count = VisualTreeHelper.GetChildrenCount(obj);

            for (int i = 0; i < count; i++)
            {
                DependencyObject child = VisualTreeHelper.GetChild(obj, i);
                // Depth-first order means a T deep inside the first child is found before a T that
                // is a later direct child.
                if (child != null && child is T)
                {
                    return (T)child;
                }

                T grandChild = child.TryFindVisualChild<T>();
                if (grandChild != null)
                {
                    return grandChild;
                }
            }

            return null;
        }

        /// <summary>
        /// Search visual tree for a child of a given object, and return the children of type T, 
        /// if any exists.
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="depObj">Parent object to search</param>
        /// <param name="shouldSearchInTChildren">Parameter whether to search in T children as well.</param>
        /// <returns>IEnumerable of type T</returns>
        public static IEnumerable<T> TryFindVisualChildren<T>(this DependencyObject depObj, bool shouldSearchInTChildren = true) where T : DependencyObject
        {
            if (depObj == null)
            {
                yield break;
            }

            for (int i = 0; i < VisualTreeHelper.GetChildrenCount(depObj); i++)
            {
                var child = VisualTreeHelper.GetChild(depObj, i);
                // The null check guards the cast, but a null child would still be passed to the
                // recursive call below.
                var isTChild = (child != null && child is T);

                if (isTChild)
                {
                    yield return (T)child;
                }

                // With shouldSearchInTChildren false, the search stops at each match, so only the
                // outermost T elements are returned.
                if (!isTChild || shouldSearchInTChildren)
                {
                    foreach (T childOfChild in child.TryFindVisualChildren<T>(shouldSearchInTChildren))
                    {
                        yield return childOfChild;
                    }
                }
            }
        }

        /// <summary>
        /// Retrieves the <see cref="DataTemplate"/> from a given <see cref="ListBoxItem"/>
        /// </summary>
        public static DataTemplate GetDataTemplateFromListBoxItem(this ListBoxItem listBoxItem)
        {
            // The first ContentPresenter found inside the item is taken to be the one holding the
            // item template.
            var contentPresenter = TryFindVisualChild<ContentPresenter>(listBoxItem);

            if (contentPresenter != null)
            {
                return contentPresenter.ContentTemplate;
            }

            return null;
        }

        /// <summary>
        /// Attempts to find a control in a <see cref="DataTemplate"/> from a given <see cref="ListBoxItem"/>
        /// </summary>
        public static object TryFindVisualChildByNameFromDataTemplateInLixtBoxItem(this ListBoxItem listBoxItem, string name)
        {
            var contentPresenter = TryFindVisualChild<ContentPresenter>(listBoxItem);

            if (contentPresenter != null)
            {
                var dataTemplate = contentPresenter.ContentTemplate;

                if (dataTemplate != null)
                {
                    // FindName needs the presenter the template was applied to; it returns null
                    // when the template has not produced its visual tree yet.
                    return dataTemplate.FindName(name, contentPresenter);
                }

                return null;
            }

            return null;
        }

        /// <summary>
        /// Gets the <see cref="ListBoxItem.DataContext"/> for a given child within a <see cref="DataTemplate"/>
        /// </summary>
        public static object GetListBoxItemDataContextFromDataTemplateChild<T>(this T child) where T : DependencyObject
        {
            // Only ancestors are searched, so this returns null for elements that are not inside a
            // ListBoxItem.
            var listBoxItem = child.TryFindParent<ListBoxItem>();

            if (listBoxItem != null)
            {
                return listBoxItem.DataContext;
            }

            return null;
        }

        /// <summary>
        /// Gets the first visible GroupItem of a ListBox
        /// </summary>
        public static GroupItem TryFindFirstGroupItemInView(this ListBox targetListBox)
        {
            ScrollViewer scrollViewer = targetListBox.TryFindVisualChild<ScrollViewer>();
            if (scrollViewer == null)
            {
                return null;
            }

            // Point (1,1) sits just inside the scroll viewer's top-left corner, so the hit element
            // is whatever is shown first.
            var groupItemFromPoint = scrollViewer.TryFindFromPoint<GroupItem>(new Point(1, 1));

            if (groupItemFromPoint == null)
            {
                // If at the very top, there will be a null there and we can use the first ListBoxItem

                var listBoxItemFromPoint = scrollViewer.TryFindFromPoint<ListBoxItem>(new Point(1, 1));

                if (listBoxItemFromPoint == null)
                {
                    return null;
                }

                // When the point hits an item rather than a group header, the group holding that
                // item is returned; this is null if the list is not grouped.
                groupItemFromPoint = listBoxItemFromPoint.TryFindParent<GroupItem>();

                return groupItemFromPoint;
            }
            else
            {
                return groupItemFromPoint;
            }
        }
    }

}
