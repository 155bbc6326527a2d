/*
 * Sizes a combo box to its own desired width plus the widest ComboBoxItem, capped by the parent's
 * actual width when the parent has an explicit Width. The base width is measured once in the
 * constructor. After Loaded, a full scan sets the width, and later item changes either grow it
 * from the new items alone or trigger a rescan.
 */
using System;
using System.Collections.Specialized;
using System.Windows;
using System.Windows.Controls;

namespace BelreVo.Platform.Presentation
{
	public partial class AutoWidthComboBox
	{
		private double baseWidth;
		private double maxItemWidth;

		public AutoWidthComboBox()
		{
			InitializeComponent();
			Measure(new Size(double.PositiveInfinity, double.PositiveInfinity));
			baseWidth = DesiredSize.Width;
			Loaded += (sender, e) => {
				RecalcWidth();
				((INotifyCollectionChanged)Items).CollectionChanged += OnCollectionChanged;
			};
		}

		private void SetMaxItemWidth(double maxItemWidth)
		{
			this.maxItemWidth = maxItemWidth;
			
			var parent = Parent as FrameworkElement;
			// Example: base 30 and widest item 120 give 150; if the parent has an explicit Width
			// and an ActualWidth of 100, the result is 100.
			var desiredWidth = baseWidth + maxItemWidth;
			Width = parent == null || double.IsNaN(parent.Width)
				? desiredWidth
				: Math.Min( desiredWidth, parent.ActualWidth );
		}

		private void RecalcWidth()
		{
			SetMaxItemWidth(GetMaxItemWidth(0, Items.Count));
		}

		private double GetMaxItemWidth(int index, int count)
		{
			double maxItemWidth = 0;
			for (var i = index; i < index+count; ++i)
			{
				// Only ComboBoxItem entries are measured; any other item object adds nothing to
				// the maximum.
				if (Items[i] is ComboBoxItem)
				{
					var item = Items[i] as ComboBoxItem;
					item.Measure(new Size(double.PositiveInfinity, double.PositiveInfinity));
					if (item.DesiredSize.Width > maxItemWidth)
						maxItemWidth = item.DesiredSize.Width;
				}
			}
			return maxItemWidth;
		}

		private void OnCollectionChanged(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
		{
			switch (e.Action)
			{
				case System.Collections.Specialized.NotifyCollectionChangedAction.Add:
				case System.Collections.Specialized.NotifyCollectionChangedAction.Replace:
					// Only the new items are measured, so a wider one can grow the width without a
					// full scan.
					var maxItemWidth = GetMaxItemWidth(e.NewStartingIndex, e.NewItems.Count);
					if (maxItemWidth > this.maxItemWidth)
					{
						SetMaxItemWidth(maxItemWidth);
					}
					else if (e.Action == System.Collections.Specialized.NotifyCollectionChangedAction.Replace
						&& e.OldItems.Count > 0)
					{
						// A replaced old item may have been the widest, so a narrower replacement
						// needs a full rescan to shrink.
						RecalcWidth();
					}
					break;

				case System.Collections.Specialized.NotifyCollectionChangedAction.Remove:
				case System.Collections.Specialized.NotifyCollectionChangedAction.Reset:
					// A removal or reset may drop the widest item, so every remaining item is
					// measured again.
					RecalcWidth();
					break;
			}		 	
		}
	}
}
