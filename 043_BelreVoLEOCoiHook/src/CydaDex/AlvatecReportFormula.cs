namespace BelreVo.LEO.CoiHook.CydaDex
{
using System;
using BelreVo.Interop.CoiDirector;
using BelreVo.Utilities.Atlas;
using Microsoft.Office.Interop.Excel;

/// <summary>
/// The Fdsreport Formula handling for the LEO Add-In.
/// </summary>
public class AlvatecReportFormula : CydaDexFormula
{
    private const string ServiceNameForFetchFromLocal = "{file}";

    public AlvatecReportFormula(Range formulaCell, ICoiEvent udfEvent, IRangeGetter utilities = null) : base(formulaCell, udfEvent, utilities)
    {
    }

    public string ReportServiceName { get; private set; }

    public string ReportParameters { get; private set; }

    public bool IsRequestForLocalFile(out string filename)
    {
        // The comparison is case-insensitive, and a null service name counts as no match.
        if (this.ReportServiceName?.Equals(ServiceNameForFetchFromLocal, StringComparison.OrdinalIgnoreCase) ?? false)
        {
            // a developer mode uses this report feature - we do not allow by default for security
            var isAllowed = AtlasProductValidity.IsAtlasFeatureActive("AlvatecReportFileDebug");
            // When the feature is off, this still returns true but with an empty filename, so
            // callers treat the request as local but get no file.
            if (isAllowed)
            {
                filename = this.ReportParameters;
            }
            else
            {
                filename = string.Empty;
                Log.Warn("Unauthorized use of local file service");
            }

            // Returning true means the service is the local file service, whether or not it is
            // allowed.
            return true;
        }

        filename = null;
        return false;
    }

    public override TableFormulaType Type => TableFormulaType.AlvatecReport;

    protected override void LoadFromCoiEvent(ICoiEvent udfEvent)
    {
        var fullCoiEvent = udfEvent as ICoiEvent2;
        // The cast assumes the event implements ICoiEvent2. Otherwise this line throws a
        // NullReferenceException.
        if (!fullCoiEvent.PropertyExists("SERVICE_NAME"))
        {
            throw new Exception("Required formula parameter $SERVICE_NAME not present");
        }

        this.ReportServiceName = (fullCoiEvent.GetProperty("SERVICE_NAME") as string).Trim();
        this.ReportParameters = fullCoiEvent.PropertyExists("URL") ? (fullCoiEvent.GetProperty("URL") as string).Trim() : null;
        Log.Debug($"Report parameters: SERVICE_NAME=\"{this.ReportServiceName}\", URL=\"{this.ReportParameters}\"");

        // trick it - there is no dataitems, but the process function is expecting it - so give it one
        var def = this.FormulaCell.Offset[2];
        this.DataItems = new DynamicInput(def);
        // Setting both inputs satisfies code that expects identifiers and data items. The base
        // loader is never called, so no options or anchor are read.
        this.Identifiers = new DynamicInput("dummy"); // same trick for the identifiers
    }
}
}
