namespace QuickReportUI
{
}
