/*
 * Builds an IDWidgetWPFControl and restyles it into one of two layouts, full or minimal. When
 * FdsApi reports offline, each wrapper constructor does nothing and TypeaheadControl stays null.
 * Otherwise it creates and enables the control, then looks up named parts with FindName and
 * resizes, hides or restyles each one it finds. A part that is missing or of another type is
 * skipped, and exceptions are logged instead of escaping. The constructors never put the control
 * into the wrapper's own Content; TypeaheadFactory reads it from TypeaheadControl.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using BelreVo.Platform.Presentation;
using BelreVo.TaskPane.FuelService;
using BelreVo.Utilities.Atlas;
using SyneTia;

namespace BelreVo.TaskPane.Lib
{
	public abstract class TypeaheadControlWrapperBase : UserControl
	{
		protected IDWidgetWPFControl _typeaheadControl;

		public IDWidgetWPFControl TypeaheadControl
		{
			get { return _typeaheadControl; }
			// A null value is ignored, so once the control is set it cannot be cleared through
			// this setter.
			protected set
			{
				if (value != null)
				{
					_typeaheadControl = value;
				}
			}
		}
    }

	public class FullFeaturedTypeaheadControlWrapper : TypeaheadControlWrapperBase
	{
		public FullFeaturedTypeaheadControlWrapper()
		{
			try
			{
				if (TypeaheadControl != null && TypeaheadControl.IsInitialized)
					return;

				if (!FdsApi.IsOnline())
				{
					return;
				}

				TypeaheadControl = new IDWidgetWPFControl();
				TypeaheadControl.Enable();

				var paddingColumnLeftTypeahead = TypeaheadControl.FindName("paddingColumnLeft") as Grid;
				if (paddingColumnLeftTypeahead != null)
				{
					paddingColumnLeftTypeahead.Width = 3;
					// SetResourceReference binds the background to the resource dynamically, so it
					// follows later changes to Gray01Brush.
					paddingColumnLeftTypeahead.SetResourceReference(BackgroundProperty, "Gray01Brush");
				}
				
				var paddingColumnRightTypeahead = TypeaheadControl.FindName("paddingColumnRight") as Grid;
				if (paddingColumnRightTypeahead != null)
				{
					paddingColumnRightTypeahead.Width = 0;
				}

				var dialogButtonTypeahead = TypeaheadControl.FindName("toolsButton") as Control;
				if (dialogButtonTypeahead != null)
				{
					// Collapsed removes the element named toolsButton from layout rather than only
					// hiding it.
					dialogButtonTypeahead.Visibility = Visibility.Collapsed;
				}

				var helpButtonTypeahead = TypeaheadControl.FindName("dialogButton") as Control;
				if (helpButtonTypeahead != null)
				{
					// The element named dialogButton is kept but shrunk to 17 units high with a 1
					// unit top margin, matching lookupButton and benchmarkMenu below.
					helpButtonTypeahead.Height = 17;
					helpButtonTypeahead.MinHeight = 17;
					helpButtonTypeahead.Padding = new Thickness(0);
					helpButtonTypeahead.Margin = new Thickness(0, 1, 0, 0);
				}

				var lookupButtonTypeahead = TypeaheadControl.FindName("lookupButton") as Menu;
				if (lookupButtonTypeahead != null)
				{
					lookupButtonTypeahead.Height = 17;
					lookupButtonTypeahead.MinHeight = 17;
					lookupButtonTypeahead.Width = 20;
					lookupButtonTypeahead.MinWidth = 20;
					lookupButtonTypeahead.Padding = new Thickness(0);
					lookupButtonTypeahead.Margin = new Thickness(0, 1, 0, 0);
				}

				var benchmarkEntitlementIcon = TypeaheadControl.FindName("benchmarkMenu") as MenuItem;
				if (benchmarkEntitlementIcon != null)
				{
					benchmarkEntitlementIcon.Padding = new Thickness(0);
					benchmarkEntitlementIcon.Height = 17;
					benchmarkEntitlementIcon.MinHeight = 17;
					benchmarkEntitlementIcon.Width = 20;
				}

				var typeahead = TypeaheadControl.GetTypeaheadControl();

				if (typeahead != null)
				{
					typeahead.Margin = new Thickness(0);
				}
			}
			catch (Exception ex)
			{
				Log.Error("Failed to initialize Typeahead control" + ex);
			}
		}
	}

	//Minimal Typeahead Control with reduced functionality.
	public class MinimalTypeaheadControlWrapper : TypeaheadControlWrapperBase
	{
		public MinimalTypeaheadControlWrapper()
		{
			try
			{
				if (TypeaheadControl != null && TypeaheadControl.IsInitialized)
					return;

				if (!FdsApi.IsOnline())
				{
					return;
				}

				TypeaheadControl = new IDWidgetWPFControl();
				TypeaheadControl.Enable();

				// Removing the browse dialog button from the control
				var dialogButton = TypeaheadControl.FindName("dialogButton") as DropDownButton;
				if (dialogButton != null)
				{
					// Collapsed, zero width and IsTabStop false together take the button out of
					// both layout and keyboard navigation.
					dialogButton.Visibility = Visibility.Collapsed;
					dialogButton.Width = 0;
					dialogButton.IsTabStop = false;
				}

				var paddingColumnLeftTypeahead = TypeaheadControl.FindName("paddingColumnLeft") as Grid;
				if (paddingColumnLeftTypeahead != null)
				{
					paddingColumnLeftTypeahead.Width = 0;
				}

				var paddingColumnRightTypeahead = TypeaheadControl.FindName("paddingColumnRight") as Grid;
				if (paddingColumnRightTypeahead != null)
				{
					paddingColumnRightTypeahead.Width = 0;
				}

				// Removing the help and entitlement buttons from the control
				var lookupButton = TypeaheadControl.FindName("lookupButton") as Menu;
				if (lookupButton != null)
				{
					// Zero width shrinks the menu without collapsing it, and IsTabStop false keeps
					// Tab from landing on it.
					lookupButton.Width = 0;
					lookupButton.IsTabStop = false;
				}
				var benchmarkMenu = TypeaheadControl.FindName("benchmarkMenu") as MenuItem;
				if (benchmarkMenu != null)
				{
					// Unlike the other parts, benchmarkMenu stays visible, restyled from the
					// fsBtnMenuItem resource at 18 units high.
					benchmarkMenu.SetResourceReference(StyleProperty, "fsBtnMenuItem");
					benchmarkMenu.Padding = new Thickness(0);
					benchmarkMenu.Height = 18;
					benchmarkMenu.IsTabStop = false;
				}

				// Here toolsButton is looked up as a Menu, so an element of another Control type
				// is skipped; the full layout casts it to Control instead.
				var toolsButton = TypeaheadControl.FindName("toolsButton") as Menu;
				if (toolsButton != null)
				{
					toolsButton.Width = 0;
					toolsButton.IsTabStop = false;
				}

				var toolsMenu = TypeaheadControl.FindName("toolsMenu") as MenuItem;
				if (toolsMenu != null)
				{
					toolsMenu.Width = 0;
					toolsMenu.IsTabStop = false;
				}

				var typeahead = TypeaheadControl.GetTypeaheadControl();
				if (typeahead != null)
				{
					// With the surrounding parts shrunk to zero width, the inner typeahead is
					// fixed at 121 units wide.
					typeahead.Width = 121;
					typeahead.Margin = new Thickness(0);
				}
			}
			catch (Exception ex)
			{
				Log.Error("Failed to initialize Typeahead control" + ex);
			}
		}
	}
}
