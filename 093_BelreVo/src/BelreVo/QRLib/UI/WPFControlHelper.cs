/*
 * Chooses a data template and a style for row and column items by exact runtime type: PeriodString
 * gets the period entries, Identifier and QuickReportUI.MERIdentifier share the identifier
 * entries, and any other item gets the formula entries.
 */
using System.Windows;
using System.Windows.Controls;

using BelreVo.QRLib.Data;

namespace BelreVo.QRLib.UI
{
    class RowColuTemplateSelector : DataTemplateSelector
    {
        public DataTemplate FormulaTemplate { get; set; }
        public DataTemplate PeriodTemplate { get; set; }
        public DataTemplate IdentifierTemplate { get; set; }

        public override DataTemplate SelectTemplate(object item, DependencyObject container)
        {
            // GetType equality rather than 'is' means a subclass of these types is treated as a
            // formula.
            if (item.GetType() == typeof(PeriodString))
            {
                return PeriodTemplate;
            }
            if (item.GetType() == typeof(Identifier))
            {
                return IdentifierTemplate;
            }

            if (item.GetType() == typeof(QuickReportUI.MERIdentifier))
            {
                return IdentifierTemplate;
            }

            return FormulaTemplate;
        }
    }

    class ColuStyleSelector : StyleSelector
    {
        public Style FormulaStyle { get; set; }
        public Style PeriodStyle { get; set; }
        public Style IdentifierStyle { get; set; }

        public override Style SelectStyle(object item, DependencyObject container)
        {
            // Mirrors the template selector's checks so each item's style matches its template.
            if (item.GetType() == typeof(PeriodString))
            {
                return PeriodStyle;
            }
            if (item.GetType() == typeof(Identifier))
            {
                return IdentifierStyle;
            }

            if (item.GetType() == typeof(QuickReportUI.MERIdentifier))
            {
                return IdentifierStyle;
            }

            return FormulaStyle;
        }
    }
}
