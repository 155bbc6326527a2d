/*
 * Lays out its children in one row or column, picked by Orientation, and gives each the same share
 * of the length along that axis. Measure offers each child an equal slice and reports the summed
 * desired lengths with the largest cross size. Arrange then cuts the final size into equal slots
 * whatever the children asked for.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace BelreVo.Platform.WelleDor.Formatter.Controls
{
	internal class EqualSizedPanel : Panel
	{
		/// <summary>
		/// Changing Orientation flips the stacking axis, so it re-runs measure and arrange here and
		/// in the parent.
		/// </summary>
		public static readonly DependencyProperty OrientationProperty =
			DependencyProperty.Register(nameof(Orientation), typeof(Orientation), typeof(EqualSizedPanel),
				new FrameworkPropertyMetadata(Orientation.Vertical)
				{
					AffectsMeasure = true
					, AffectsArrange = true
					, AffectsParentArrange = true
					, AffectsParentMeasure = true
				}
			);

		public Orientation Orientation
		{
			get { return (Orientation)GetValue(OrientationProperty); }
			set { SetValue(OrientationProperty, value); }
		}

		protected override Size MeasureOverride(Size availableSize)
		{
			Size s = new Size();
			if (Orientation == Orientation.Horizontal)
			{
				// With 300 available and 3 children, each child is measured against 100.
				availableSize.Width = availableSize.Width / InternalChildren.Count;
			}
			else
			{
				availableSize.Height = availableSize.Height / InternalChildren.Count;
			}

			foreach (FrameworkElement child in InternalChildren)
			{
				child.Measure(availableSize);
				if (Orientation == Orientation.Horizontal)
				{
					s.Width += child.DesiredSize.Width;
					s.Height = Math.Max(child.DesiredSize.Height, s.Height);
				}
				else
				{
					s.Height += child.DesiredSize.Height;
					s.Width = Math.Max(child.DesiredSize.Width, s.Width);
				}
			}
			// With no children the loop never runs, so the desired size stays 0 by 0.
			return s;
		}

		protected override Size ArrangeOverride(Size finalSize)
		{
			Double offset = 0;
			Size s = new Size();
			if (Orientation == Orientation.Horizontal)
			{
				// Slots ignore desired sizes: 300 wide with 3 children puts slots at x 0, 100 and
				// 200, each 100 wide and full height.
				s.Width = finalSize.Width / InternalChildren.Count;
				s.Height = finalSize.Height;
			}
			else
			{
				s.Width = finalSize.Width;
				s.Height = finalSize.Height / InternalChildren.Count;
			}
			foreach (UIElement child in InternalChildren)
			{

				if (Orientation == Orientation.Horizontal)
				{
					child.Arrange(new Rect(new Point(offset, 0), s));
					offset += s.Width;
				}
				else
				{
					child.Arrange(new Rect(new Point(0, offset), s));
					offset += s.Height;
				}
			}

			return finalSize;
		}
	}
}
