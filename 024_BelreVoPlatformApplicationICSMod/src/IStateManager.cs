/*
 * Declares how application and workspace state is loaded and saved, and the resource manager that
 * supplies static data during loading. Loading application state is given an
 * IStaticResourceManager and returns nothing. Loading workspace state, both saves and the
 * loaded-from-workspace check return bool. The resource manager exposes an annotation parser, XML
 * and JSON strings, configuration, benchmark menus, a calendar converter, chart-type behaviors,
 * read-only right-click transformations and intraday frequency limits.
 */
using System.Collections.ObjectModel;
using BelreVo.Platform.ApplicationInterface;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Benchmarks;
using BelreVo.Platform.Application.ICS.General.ChartTypeBehavior;
using BelreVo.Platform.Application.ICS.General.Frequency;
using BelreVo.Platform.Application.ICS.Model.RightClickTransformations;

namespace BelreVo.Platform.Application.ICS.Model
{
    public interface IStateManager
    {
        void LoadApplicationState(State state, IStaticResourceManager manager);
        bool LoadWorkspaceState(State state, IApplicationState workspaceState);
        bool SaveApplicationState(State state);
        bool SaveWorkspaceState(State state, IApplicationState workspaceState);
        bool IsLoadedFromWorkspace(IApplicationState state);
    }

    public interface IStaticResourceManager
    {
        void FireSecondaryPayloads();
        AnnotationListParser AnnotationList { get; }
        string SeriesLibraryXml { get; }
        ConfigurationInfo ConfigInfo { get; }
        bool UserSupportsSuperClientAccess { get; }
        string UserPropertyLabels { get; set; }
        string LabelsXml { get; }
        string AppSettingsJson { get; set; }
        BenchmarkMenus BenchmarkMenus { get; }
        CalendarConverter CalendarConverter { get; }
        ChartTypeDefinitionCollection ChartTypeBehaviors { get; }
        ReadOnlyDictionary<string, RightClickTransformation> RightClickTransformations { get; }
        FrequencyLimits GetIntradayLimits();
    }
}
