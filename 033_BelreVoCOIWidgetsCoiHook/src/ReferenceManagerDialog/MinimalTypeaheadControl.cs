/*
 * Builds a stripped-down typeahead widget for the reference value field. The constructor creates
 * and enables the widget, clears its merged resource dictionaries and tooltip, and collapses a
 * fixed list of named parts. It then sizes the inner typeahead into an auto-width, fixed-height
 * box with hint text. Any exception during setup is logged and swallowed, so TypeaheadControl can
 * end up null or only partly set up; the dialog checks it before use.
 */
using System;
using System.Windows;

using BelreVo.COIWidgets.CoiHook.Properties;
using BelreVo.Platform.Presentation;
using BelreVo.Platform.Presentation.Typeahead;
using BelreVo.Utilities.Atlas;
using SyneTia;

namespace BelreVo.COIWidgets.CoiHook.ReferenceManagerDialog
{
    public class MinimalTypeaheadControl : System.Windows.Controls.UserControl
    {
        private IDWidgetWPFControl _typeaheadControl;
        private const double TEXTBOX_HEIGHT = 20.0;
        public IDWidgetWPFControl TypeaheadControl
        {
            get => _typeaheadControl;
            private set => _typeaheadControl = value;
        }
        /// <summary>
        /// These names are looked up in the widget's name scope. A name that isn't found is skipped
        /// by CollapseItem.
        /// </summary>
        private readonly string[] _itemsToCollapse =
        {
            "paddingColumnLeft", "paddingColumnRight", "dialogButton", "lookupButton", "benchmarkMenu",
            "toolsButton", "toolsMenu"
        };

        public MinimalTypeaheadControl()
        {
            try
            {
                TypeaheadControl = new IDWidgetWPFControl();
                TypeaheadControl.Enable();
                TypeaheadControl.Resources.MergedDictionaries.Clear();
                TypeaheadControl.ToolTip = null;
                foreach (string item in _itemsToCollapse)
                    CollapseItem(item);

                IDWidgetTypeaheadControl typeaheadInternalControl = TypeaheadControl.GetTypeaheadControl();
                if (typeaheadInternalControl != null)
                {
                    // NaN lets the width follow the layout. The height is pinned to 20 on both the
                    // inner control and its widget so the two match.
                    typeaheadInternalControl.Width = Double.NaN;
                    typeaheadInternalControl.Height = TEXTBOX_HEIGHT;
                    typeaheadInternalControl.Widget.Height = TEXTBOX_HEIGHT;
                    typeaheadInternalControl.Widget.ToolTip = null;
                    HintTextService.SetHintText(typeaheadInternalControl.Widget, 
                        Properties.Resources.ReferenceManagerDialog_ValueHintText);
                    typeaheadInternalControl.ToolTip = null;
                    typeaheadInternalControl.VerticalAlignment = VerticalAlignment.Center;
                    // A null style drops the style set on the control, so WPF falls back to its
                    // default style lookup.
                    typeaheadInternalControl.Style = null;
                }
            }
            catch (Exception e)
            {
                Log.Error("Failed to initialize Typeahead control", e);
            }
        }
        
        private void CollapseItem(string itemName)
        {
            // FindName returns null for a missing name, and an element that isn't a UIElement
            // fails the pattern; in both cases the widget is left unchanged.
            if (!(TypeaheadControl.FindName(itemName) is UIElement item))
                return;

            // Collapsed rather than Hidden, so the part also gives up its layout space.
            item.Visibility = Visibility.Collapsed;
        }
    }
}
