/*
 * WPF style and template selectors that pick a container style or data template for each bound
 * item by testing its view model type and flags. Some look up styles by resource key from the
 * items control that owns the container. Others return the styles or templates assigned to their
 * own properties. Each falls back to a default when the item is not of the expected type, except
 * the list view template selector, which returns null.
 */
using System.Windows;
using System.Windows.Controls; 
using BelreVo.TaskPane.Panes.Insert.ViewModels;
using BelreVo.TaskPane.Lib;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Panes.Insert
{
    #region General

    /// <summary>
    /// Selector that finds the correct ContainerStyle for Source Filtering
    /// </summary>
    /// <returns>style to be used for this item of the CheckBoxList</returns>
    public class SourceFilterContainerStyleSelector : StyleSelector
    {
        public override Style SelectStyle(object item,
            DependencyObject container)
        {
            // The owning items control is resolved from the container so that FindResource
            // searches its resource scope, including ancestor and application resources.
            ItemsControl itemsControl =
              ItemsControl.ItemsControlFromItemContainer(container);

            // Only a SourceFilterViewModel whose Name is "SelectAllNone" gets the select-clear-all
            // style; every other item, including items of other types, gets the normal filter
            // style.
            if (item is SourceFilterViewModel && (item as SourceFilterViewModel).Name == "SelectAllNone")
                return (Style)itemsControl.FindResource("SourceFilterSelectClearAllContainerStyle");
            else
                return (Style)itemsControl.FindResource("SourceFilterContainerStyle");
        }
    }

    /// <summary>
    /// Selector to choose the format string
    /// </summary>
    /// <returns>style to use with this text item</returns>
    public class FormulaFormatContainerStyleSelector : StyleSelector
    {
        public Style FormatTextStyle { get; set; }
        public Style FormatMenuStyle { get; set; }

        public override Style SelectStyle(object item,
            DependencyObject container)
        {

            // Category view models get the menu style; any other item, including null, gets the
            // text style.
            if (item is FormulaFormatCategoryViewModel)
                return FormatMenuStyle;
            else
                return FormatTextStyle;
        }
    }

    /// <summary>
    /// Selector that finds the correct ContainerStyle for Group Dragging
    /// </summary>
    /// <returns>style to be used for this item of the TreeView</returns>
    public class GroupContainerStyleSelector : StyleSelector
    {
        public override Style SelectStyle(object item,
            DependencyObject container)
        {
            ItemsControl itemsControl =
              ItemsControl.ItemsControlFromItemContainer(container);

            // Group view models get the group tree item style; every other node falls back to
            // fsTreeViewItem.
            if (item is FormulaListGroupViewModel)
                return (Style)itemsControl.FindResource("listGroupTreeViewItemStyle");
            else
                return (Style)itemsControl.FindResource("fsTreeViewItem");
        }
    }

    /// <summary>
    /// Selector for normal vs no highlight lists
    /// </summary>
    public class FormulaListBoxItemStyleSelector : StyleSelector
    {
        public Style ListViewItemStyle { get; set; }

        public Style ListViewItemNoHighlightStyle { get; set; }
        
        public override Style SelectStyle(object item, DependencyObject container)
        {
            ItemsControl itemsControl =
              ItemsControl.ItemsControlFromItemContainer(container);

            // Items other than formula definitions get the no-highlight style, and formula
            // definitions get the normal highlighted style, both found by resource key.
            if (!(item is FormulaDefinitionViewModel))
            {
                return (Style)itemsControl.FindResource("ListViewItemNoHighlightStyle");
            }
            return (Style)itemsControl.FindResource("ListViewItemStyle");
        }

    }
    #endregion

    /// <summary>
    /// Selector that serves the correct template to the formula definition view based upon the argument type
    /// </summary>
    public class ArgTemplateSelector : DataTemplateSelector
    {
        public DataTemplate TextTemplate { get; set; }
        public DataTemplate DateTemplate { get; set; }
        public DataTemplate EnumTemplate { get; set; }
        public DataTemplate NumericTemplate { get; set; }
        public DataTemplate FormulaTemplate { get; set; }
        public DataTemplate MoreTemplate { get; set; }
        public DataTemplate VariableArgTemplate { get; set; }

        public override DataTemplate SelectTemplate(object item, DependencyObject container)
        {
            // Branches are checked in order, so the first matching definition flag wins; for
            // example, a definition flagged both date and numeric gets DateTemplate, and one
            // flagged enum and variable-arg gets EnumTemplate.
            var vm = item as ArgumentInstanceViewModel;
            if (vm != null)
            {
                // This check runs ahead of every other flag: a lookup argument with no combo and
                // no lookup dialog URL is shown as plain text when IsStandaloneOfficeUser is true.
                if (vm.Definition.IsLookup && !(vm.Definition.HasCombo) && 
                    StandaloneUtilities.IsStandaloneOfficeUser()&& string.IsNullOrEmpty(vm.Definition.LookupDialogUrl))
                {
                    return TextTemplate;
                }
                else if (vm.Definition.IsDate)
                {
                    return DateTemplate;
                }
                else if (vm.Definition.IsEnum)
                {
                    return EnumTemplate;
                }
                else if (vm.Definition.IsVariableArg)
                {
                    return VariableArgTemplate;
                }
                else if (vm.Definition.IsNumeric)
                {
                    return NumericTemplate;
                }
                else if (vm.Definition.IsMore)
                {
                    return MoreTemplate;
                }
                else if (vm.Definition.IsFormula)
                {
                    return FormulaTemplate;
                }

                // An argument whose definition sets none of the flags gets TextTemplate, as does
                // any item that is not an argument instance.
                return TextTemplate;
            }

            return TextTemplate;
        }
    }

    /// <summary>
    /// Selector that determines if a given CBG should have no reference helpers or Apw Reference Helper 
    /// </summary>
    public class ReferenceTemplateSelector : DataTemplateSelector
    {
        public DataTemplate ReferenceTemplate { get; set; }

        public DataTemplate BlankTemplate { get; set; }

        public override DataTemplate
            SelectTemplate(object item, DependencyObject container)
        {
            var identifierViewModel = item as IdentifierViewModel;
            // The reference template is used only for an identifier view model with
            // IsApwReferencingEnabled set; null and items of any other type get the blank
            // template.
            if (identifierViewModel != null && identifierViewModel.IsApwReferencingEnabled)
            {          
                return ReferenceTemplate;
            }           

            return BlankTemplate;
        }
    }

    /// <summary>
    /// Selector that determines what kind of reference widget we should be using on this cell
    /// </summary>
    public class ReferenceWidgetSelector : DataTemplateSelector
    {
        public DataTemplate ReferenceTemplate { get; set; }

        public DataTemplate CellReferenceTemplate { get; set; }

        public DataTemplate BlankTemplate { get; set; }

        public override DataTemplate
            SelectTemplate(object item, DependencyObject container)
        {
            if (item is ArgumentInstanceViewModel)
            {
                ArgumentInstanceViewModel vm = (item as ArgumentInstanceViewModel);

                // Cell referencing takes precedence, so an argument that allows both cell and Apw
                // referencing gets CellReferenceTemplate.
                if (vm.CanCellReference)
                {
                    return CellReferenceTemplate;
                }

                if (vm.CanApwReference)
                {
                    return ReferenceTemplate;
                }

                return BlankTemplate;
            }

            return BlankTemplate;
        }
    }

    /// <summary>
    /// Selector that renders items either individually or as a mini table
    /// </summary>
    public class ListViewDataTemplateSelector : DataTemplateSelector
    {
        public DataTemplate DataItemTemplateDetailView { get; set; }

        public DataTemplate DataItemTemplateSyntaxView { get; set; }

        public override DataTemplate SelectTemplate(object item, DependencyObject container)
        {
            // Items that are not formula definitions get no template from this selector.
            if (!(item is FormulaDefinitionViewModel))
            {
                return null;
            }

            // The global ListSyntaxView setting is read each time a template is selected: only
            // SyntaxOnly yields the syntax template, and every other value yields the detail
            // template.
            if (SidebarSettings.ListSyntaxView.Value != ListViewType.SyntaxOnly)
            {
                return DataItemTemplateDetailView;
            }
            else
            {
                return DataItemTemplateSyntaxView;
            }
        }
    }
}
