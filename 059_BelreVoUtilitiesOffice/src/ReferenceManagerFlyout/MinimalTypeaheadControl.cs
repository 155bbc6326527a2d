/*
 * Builds a cut-down SyneTia ID widget to use as a compact typeahead. The constructor creates and
 * enables the widget, then looks up its named parts. It hides or shrinks the dialog, lookup,
 * benchmark and tools controls, zeroes the side padding columns, and gives the inner typeahead box
 * a fixed width. The configured widget is exposed through TypeaheadControl, and callers place it
 * in their own layout. Any exception during setup is logged and leaves IsInitialized false.
 */
using BelreVo.Utilities.Atlas;
using System;
using System.Windows;
using System.Windows.Controls;

using BelreVo.Platform.Presentation;


namespace BelreVo.Utilities.Office.ReferenceManagerFlyout
{
    public class MinimalTypeaheadControl : UserControl
    {

        #region Declarations

        /// <summary>
        /// Set to true only after every customisation step below completes; the catch block resets
        /// it to false.
        /// </summary>
        protected bool IsInitialized = false;
        protected SyneTia.IDWidgetWPFControl _typeaheadControl;

        public SyneTia.IDWidgetWPFControl TypeaheadControl
        {
            get
            {
                return _typeaheadControl;
            }
            // The protected setter ignores null, so once a widget is assigned it cannot be cleared
            // through this property.
            protected set
            {
                if (value != null)
                {
                    _typeaheadControl = value;
                }
            }
        }

        protected readonly object InitializeLock = new object();
        #endregion Declarations

        #region Methods

        public MinimalTypeaheadControl()
        {
            try
            {
                lock (InitializeLock)
                {
                    if (IsInitialized)
                    {
                        return;
                    }

                    TypeaheadControl = new SyneTia.IDWidgetWPFControl();
                    TypeaheadControl.Enable();

                    // Each part is fetched by name from the widget. When the name is absent or the
                    // element is of another type, 'as' yields null and that step is skipped, so a
                    // widget lacking a part does not throw here.
                    var dialogButton = TypeaheadControl.FindName("dialogButton") as DropDownButton;
                    if (dialogButton != null)
                    {
                        dialogButton.Visibility = Visibility.Collapsed;
                        // Width is forced to 0 as well as collapsed, and tab stops are removed so
                        // keyboard focus passes over the hidden parts.
                        dialogButton.Width = 0;
                        dialogButton.IsTabStop = false;
                    }

                    var paddingColumnLeft = TypeaheadControl.FindName("paddingColumnLeft") as Grid;
                    if (paddingColumnLeft != null)
                    {
                        paddingColumnLeft.Width = 0;
                    }

                    var paddingColumnRight = TypeaheadControl.FindName("paddingColumnRight") as Grid;
                    if (paddingColumnRight != null)
                    {
                        paddingColumnRight.Width = 0;
                    }

                    var lookupButton = TypeaheadControl.FindName("lookupButton") as Menu;
                    if (lookupButton != null)
                    {
                        lookupButton.Visibility = Visibility.Collapsed;
                        lookupButton.IsTabStop = false;
                    }

                    var benchmarkMenu = TypeaheadControl.FindName("benchmarkMenu") as MenuItem;
                    if (benchmarkMenu != null)
                    {
                        benchmarkMenu.Visibility = Visibility.Collapsed;
                        // The style is set as a resource reference, so it is resolved at run time
                        // from the element's resource lookup, and a missing key raises no error at
                        // this point.
                        benchmarkMenu.SetResourceReference(FrameworkElement.StyleProperty, "fsBtnMenuItem");
                        benchmarkMenu.Padding = new Thickness(0);
                        benchmarkMenu.Height = 18;
                        benchmarkMenu.IsTabStop = false;
                    }

                    var toolsButton = TypeaheadControl.FindName("toolsButton") as Menu;
                    if (toolsButton != null)
                    {
                        toolsButton.Visibility = Visibility.Collapsed;
                        toolsButton.IsTabStop = false;
                    }

                    var toolsMenu = TypeaheadControl.FindName("toolsMenu") as MenuItem;
                    if (toolsMenu != null)
                    {
                        toolsMenu.Visibility = Visibility.Collapsed;
                        toolsMenu.IsTabStop = false;
                    }

                    var idWidgetTypeaheadControl = TypeaheadControl.GetTypeaheadControl();
                    if (idWidgetTypeaheadControl != null)
                    {
                        // The inner edit box gets a fixed width of 121 and no margin.
                        idWidgetTypeaheadControl.Width = 121;
                        idWidgetTypeaheadControl.Margin = new Thickness(0);
                    }

                    IsInitialized = true;
                }
            }
            catch (Exception e)
            {
                // The exception text is appended to the message and is not rethrown, so callers
                // must check the widget's state rather than catch. If the failure came after the
                // widget was created, TypeaheadControl already holds a partly configured widget.
                Log.Error("Failed to initialize Typeahead control" + e);
                IsInitialized = false;
            }
        }
        #endregion Methods
    }
}
