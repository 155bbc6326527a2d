/*
 * Lists the output kinds, each with a description and an icon image URI, and a sample-image URI
 * for the three chart kinds; MERBasedOnType and eChartMode are further option enums.
 */
using System.ComponentModel;
using BelreVo.QRLib;

namespace QuickReportUI
{
    /// <summary>
    /// SA_ViewModel treats every value other than Report as a chart output.
    /// </summary>
    enum ExcelOutput
    {
        [ImageSource("pack://application:,,,/QuickReportUI;component/Bitmaps/table.png")]
        [DescriptionAttribute("report")]
        Report,
        [ImageSource("pack://application:,,,/QuickReportUI;component/Bitmaps/chart.png")]
        [SampleSource("pack://application:,,,/QuickReportUI;component/Bitmaps/samplechart.png")]
        [DescriptionAttribute("bar chart")]
        Chart,
        [ImageSource("pack://application:,,,/QuickReportUI;component/Bitmaps/pie.png")]
        [SampleSource("pack://application:,,,/QuickReportUI;component/Bitmaps/samplepie.png")]
        [DescriptionAttribute("pie chart")]
        Pie,
        [ImageSource("pack://application:,,,/QuickReportUI;component/Bitmaps/line.png")]
        [SampleSource("pack://application:,,,/QuickReportUI;component/Bitmaps/sampleline.png")]
        [DescriptionAttribute("line chart")]
        Line
    }
    enum MERBasedOnType
    {
        eFixed,
        eAsOfDate,
        eNone
    }

    /// <summary>
    /// SA_ViewModel clears improvedTimeAxis when eFDSChart is chosen.
    /// </summary>
    enum eChartMode
    {
        [DescriptionAttribute("FDSChart")]
        eFDSChart,
        [DescriptionAttribute("Excel Chart")]
        eXLChart
    }
}
