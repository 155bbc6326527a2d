using System.Collections.Generic;
using System.Windows;
using System.Windows.Media;

namespace BelreVo.Utilities.ProgressMeter
{
	public static class AlvatecVisualTreeHelper
	{
		/// <summary>
		/// Walks up one parent at a time and returns the nearest ancestor of type T, or null when
		/// the root is reached without a match.
		/// </summary>
		public static T TryFindParent<T>(this DependencyObject child) where T : DependencyObject
		{
			var parentObject = child.GetParentObject();

			if (parentObject == null) return null;

			var parent = parentObject as T;
			return parent ?? parentObject.TryFindParent<T>();
		}

		/// <summary>
		/// Returns the logical parent where one exists and falls back to the visual parent, so
		/// elements inside templates still resolve upward.
		/// </summary>
		public static DependencyObject GetParentObject(this DependencyObject child)
		{
			if (child == null) return null;

			//handle content elements separately
			if (child is ContentElement contentElement)
			{
				// Content elements have no visual parent, so VisualTreeHelper cannot be used for
				// them.
				var parent = ContentOperations.GetParent(contentElement);
				if (parent != null) return parent;

				return contentElement is FrameworkContentElement fce ? fce.Parent : null;
			}

			//also try searching for parent in framework elements (such as DockPanel, etc)
			if (child is FrameworkElement frameworkElement)
			{
				var parent = frameworkElement.Parent;
				if (parent != null) return parent;
			}

			//if it's not a ContentElement/FrameworkElement, rely on VisualTreeHelper
			return VisualTreeHelper.GetParent(child);
		}

		/// <summary>
		/// Depth-first search of the visual tree. A child whose name matches but whose type is not
		/// T yields null instead of continuing the search.
		/// </summary>
		public static T FindVisualChildByName<T>(DependencyObject parent, string name) where T : DependencyObject
		{
			for (var i = 0; i < VisualTreeHelper.GetChildrenCount(parent); i++)
			{
				var child = VisualTreeHelper.GetChild(parent, i);
				var controlName = child.GetValue(FrameworkElement.NameProperty) as string;

				if (controlName == name)
				{
					return child as T;
				}

				var result = FindVisualChildByName<T>(child, name);
				if (result != null)
					return result;
			}

			return null;
		}


		/// <summary>
		/// Lazy depth-first enumeration of T descendants. Framework and content elements are walked
		/// through the logical tree, everything else through the visual tree.
		/// </summary>
		public static IEnumerable<T> FindChildren<T>(this DependencyObject source) where T : DependencyObject
		{
			if (source != null)
			{
				var childs = source.GetChildObjects();
				foreach (var child in childs)
				{
					if (child != null && child is T)
						yield return (T) child;

					foreach (var descendant in FindChildren<T>(child))
						yield return descendant;
				}
			}
		}

		public static IEnumerable<DependencyObject> GetChildObjects(this DependencyObject parent)
		{
			if (parent == null) yield break;

			if (parent is ContentElement || parent is FrameworkElement)
			{
				//use the logical tree for content / framework elements
				foreach (object obj in LogicalTreeHelper.GetChildren(parent))
				{
					if (obj is DependencyObject dependencyObject)
						yield return dependencyObject;
				}
			}
			else
			{
				//use the visual tree per default
				int count = VisualTreeHelper.GetChildrenCount(parent);
				for (int i = 0; i < count; i++)
					yield return VisualTreeHelper.GetChild(parent, i);
			}
		}

		/// <summary>
		/// Finds the first DependencyObject of the given type at the given point of the reference element
		/// </summary>
		/// <typeparam name="T">The type of the parent to search for</typeparam>
		/// <param name="reference">The reference UI element to compute against</param>
		/// <param name="point">the x/y coordinates to use</param>
		public static T TryFindFromPoint<T>(UIElement reference, Point point) where T : DependencyObject
		{
			// Hit-testing may land on an inner part of a template, so the search climbs from the
			// element that was hit.
			if (!(reference.InputHitTest(point) is DependencyObject element))
				return null;

			if (element is T) return (T)element;

			return element.TryFindParent<T>();
		}
	}
}
