using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;

namespace BelreVo.TaskPane.Lib.Controls
{
    /// <summary>
    /// A panel designed to expand the TP to its maximum height whenever possible, based on the number of expanded Expanders. 
    /// It also forces the TP to collapse to its minimum height whenever possible. This panel is shared by the detail and item list panel, since 
    /// the formulabar cannot be shared without much work.
    /// </summary>
    public class DetailSizingPanel : SizingPanel
	{
		/// <summary>
		/// Counts the open expanders in one control and sums the heights of its collapsed ones.
		/// </summary>
		struct ContextManagerSensitiveControlInfo
		{
			public int NumberOfExpanders;
			public double FixedHeight;

			public double AvailableHeightOfControl(double spacePerExpander)
			{
				// With 100 per expander, two open expanders and 30 fixed, the result is 230.
				return (spacePerExpander * NumberOfExpanders) + FixedHeight;
			}
		}

		/// <summary>
		/// Controls whose desired height fits their share get that height, and the space they use
		/// is removed. The rest are sized again over the space left, which repeats until every
		/// control fits or none does.
		/// </summary>
		public override void AllocateAdjustableHeights(List<ControlSizing> sizableControls, double availableSpace)
		{
			if (sizableControls.Count == 0)
			{
				return;
			}
			var controlInfo = new Dictionary<ControlSizing, ContextManagerSensitiveControlInfo>(sizableControls.Count);

			int totalExpanders = 0;
			//Start be seeing how many collapsed and how many expanded expanders there are
			double totalFixedHeight = 0.0;
			foreach (ControlSizing controlScratch in sizableControls)
			{
				var expanders = UIHelper.FindVisualChildren<Expander>(controlScratch.Control);
				var sensitiveScratch = new ContextManagerSensitiveControlInfo();
				foreach (var expander in expanders)
				{
					if (expander != null && expander.IsVisible)
					{
						if (expander.IsExpanded)
						{
							sensitiveScratch.NumberOfExpanders++;
							++totalExpanders;
						}
						else
						{
							// Collapsed expanders keep their desired height and take no share of
							// the spare space.
							sensitiveScratch.FixedHeight += expander.DesiredSize.Height;
							totalFixedHeight += expander.DesiredSize.Height;
						}
					}
				}
				controlInfo[controlScratch] = sensitiveScratch;
			}

			// If there are no expanders in any of the controls, we just do a normal expansion
			if (totalExpanders == 0)
			{
				base.AllocateAdjustableHeights(sizableControls, availableSpace);
				return;
			}

			// Can be negative when collapsed expanders already overflow; the share may then be
			// below zero.
			double spacePerExpander = (availableSpace - totalFixedHeight) / totalExpanders;

			var fixedInSomeWay = new List<ControlSizing>(sizableControls.Count);
			foreach (ControlSizing controlScratch in sizableControls)
			{
				var dataScratch = controlInfo[controlScratch];
				if (controlScratch.DesiredHeight <= dataScratch.AvailableHeightOfControl(spacePerExpander) && controlScratch.DesiredHeight <= availableSpace)
				{
					controlScratch.AllocateToDesiredHeight();
					availableSpace -= controlScratch.AllocatedHeight;
				}
				else
				{
					fixedInSomeWay.Add(controlScratch);
				}
			}
			if (fixedInSomeWay.Count == 0)
			{
				return;
			}
			// When no control fits, every control gets its share, even though that can be below
			// its desired height.
			if (fixedInSomeWay.Count == sizableControls.Count)
			{
				foreach (ControlSizing controlScratch in sizableControls)
				{
					var dataScratch = controlInfo[controlScratch];
					controlScratch.AllocatedHeight = dataScratch.AvailableHeightOfControl(spacePerExpander);
				}
				return;
			}
			// Recursion ends because every pass either returns or shrinks the list by at least one
			// control.
			AllocateAdjustableHeights(fixedInSomeWay, availableSpace);
		}
		
		/// <summary>
		/// A visible element can take extra space only when it holds a visible, expanded expander
		/// marked as auto-sizing.
		/// </summary>
		protected override bool CanFillExtraSpace(UIElement element)
		{
			if (element == null || element.Visibility != Visibility.Visible)
			{
				return false;
			}
			var expanders = UIHelper.FindVisualChildren<Expander>(element);
			foreach (var expander in expanders)
			{
				if (expander != null && expander.IsExpanded && expander.Visibility == Visibility.Visible && GetCanAutoSize(expander))
				{
					return true;
				}
			}
			return false;
		}
	}
}
