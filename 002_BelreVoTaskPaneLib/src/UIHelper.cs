/*
 * Searches WPF trees for elements of a given type and copies objects through a XAML round trip.
 * The Find methods walk the visual tree through VisualTreeHelper. RecursiveFindControls follows
 * each element's content property instead. CloneControl serializes with XamlWriter and reloads
 * with XamlReader.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using System.Windows.Media;

namespace BelreVo.TaskPane.Lib
{
	public static class UIHelper
	{
		public static T FindVisualParent<T>(DependencyObject child) where T : DependencyObject
		{
			var parentObject = VisualTreeHelper.GetParent(child);

			if (parentObject == null)
			{
				return null;
			}

			var parent = parentObject as T;

			// Recurses upward until it reaches an ancestor of type T or the root; child itself is
			// never returned.
			return parent ?? FindVisualParent<T>(parentObject);
		}

		public static T FindVisualChild<T>(DependencyObject depObj) where T : DependencyObject
		{
			if (depObj != null)
			{
				for (var i = 0; i < VisualTreeHelper.GetChildrenCount(depObj); i++)
				{
					var child = VisualTreeHelper.GetChild(depObj, i);
					// Each child is tested before its own subtree, so the result is the first
					// match in depth-first order; depObj itself is not tested.
					if (child != null && child is T)
					{
						return (T)child;
					}

					var childItem = FindVisualChild<T>(child);
					if (childItem != null)
						return childItem;
				}
			}
			return null;
		}

		public static List<T> FindVisualChildren<T>(DependencyObject depObj) where T : DependencyObject
		{
			var validDescendents = new List<T>();
			if (depObj == null)
			{
				return validDescendents;
			}

			// Unlike FindVisualChild, depObj itself can match. A matching node ends the descent,
			// so a T nested inside another T is not collected.
			if (depObj is T)
			{
				validDescendents.Add(depObj as T);
				return validDescendents;
			}

			for (var i = 0; i < VisualTreeHelper.GetChildrenCount(depObj); i++)
			{
				var child = VisualTreeHelper.GetChild(depObj, i);
				if (child != null && child is T)
				{
					validDescendents.Add(child as T);
					continue;
				}

				var validDescendantChildren = FindVisualChildren<T>(child);

				if (validDescendantChildren == null)
				{
					continue;
				}

				validDescendents.AddRange(validDescendantChildren);
			}

			return validDescendents;
		}

		// This method will not get controls that are Templated or declared outside of XAML in C#, but will work for nested XAML defined controls.
		public static IEnumerable<T> RecursiveFindControls<T>(DependencyObject o, int depth, int maxDepth) where T : DependencyObject
		{
			// The method is a lazy iterator, so nothing is searched until the result is
			// enumerated.
			if (o != null)
			{
				// This Foreign function interface will return an array of size 1. See http://www.mindscapehq.com/blog/index.php/2009/05/06/accessing-contentpropertyattribute-in-wpf-controls-using-reflection/
				var arr = o.GetType().GetCustomAttributes(typeof(ContentPropertyAttribute), true);

				if (arr != null && arr.Length > 0 && arr[0] is ContentPropertyAttribute && arr[0] != null)
				{
					var name = (arr[0] as ContentPropertyAttribute).Name;

					// Only content properties named Content or Children are followed; any other
					// content property yields nothing.
					if (string.Equals(name, "Content") || string.Equals(name, "Children"))
					{
						var o2 = o.GetType().GetProperty(name).GetValue(o, null);

						if (o2 is UIElementCollection)
						{
							foreach (var child in (IEnumerable)o2)
							{
								if (child != null && child is T)
								{
									yield return child as T;
								}
								else if (maxDepth == 0 || depth < maxDepth)
								{
									foreach (var control in RecursiveFindControls<T>(child as DependencyObject, depth + 1, maxDepth))
									{
										yield return control;
									}
								}
							}
						}
						else if (o2 is T)
						{
							yield return o2 as T;
						}
						else if (maxDepth == 0 || depth < maxDepth)
						{
							foreach (var control in RecursiveFindControls<T>(o2 as DependencyObject, depth + 1, maxDepth))
							{
								yield return control;
							}
						}
					}
				}
			}
		}

		public static T CloneControl<T>(this T original) where T : class
		{
			if (original == null) { return null; }

			object clonedControl;
			using (var stream = new MemoryStream()) // save the widget first
			{
				XamlWriter.Save(original, stream);
				// Save leaves the stream position at the end, and Load reads from the current
				// position, so the stream must be rewound first.
				stream.Seek(0, SeekOrigin.Begin);
				clonedControl = XamlReader.Load(stream);
			}

			// Null comes back for a null original or when the loaded object is not a T; errors
			// from Save or Load propagate to the caller.
			return (clonedControl is T) ? (T)clonedControl : null;
		}
	}
}
