using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.OiRemote.Common.Interfaces;
using BelreVo.OiRemote.Common.Services;
using BelreVo.OiRemote.Features.Services;
using BelreVo.TaskPane.Manager.Containers;
using BelreVo.TaskPane.Lib;
using static BelreVo.TaskPane.Lib.Globals;
using Constants = BelreVo.TaskPane.Lib.Globals.Constants;
using BelreVo.TaskPane.Panes.CloudRefresh;
using BelreVo.TaskPane.Panes.Detail;
using BelreVo.TaskPane.Panes.Debug;
using BelreVo.TaskPane.Panes.Insert;
using BelreVo.TaskPane.Panes.OiRemote;
using BelreVo.TaskPane.Panes.OutlookMain;
using BelreVo.TaskPane.Panes.Pitchly;
using BelreVo.TaskPane.Panes.Troubleshooting;

namespace BelreVo.TaskPane.Manager
{
    public static class PaneFactory
    {
        /// <summary>
        /// A new dictionary is built on every read, so callers may change the result without
        /// affecting others, but repeated reads in a loop rebuild it each time.
        /// </summary>
        public static Dictionary<PaneType, PaneClassInfo> PaneClassDictionary
        {
            get
            {
                // OIRemote has no entry here because its panes come from feature definitions, so
                // indexing this dictionary with OIRemote throws KeyNotFoundException.
                return new Dictionary<PaneType, PaneClassInfo>()
                {
                    { PaneType.ExcelEdit, new PaneClassInfo(PaneType.ExcelEdit, Constants.TabIdEdit, Constants.TabDisplayNameEdit) },
                    { PaneType.ExcelInsert, new PaneClassInfo(PaneType.ExcelInsert, Constants.TabIdInsert, Constants.TabDisplayNameInsert) },
                    { PaneType.PowerPointInsert, new PaneClassInfo(PaneType.PowerPointInsert, Constants.TabIdInsert, Constants.TabDisplayNameInsert) },
                    { PaneType.PowerPointEdit, new PaneClassInfo(PaneType.PowerPointEdit, Constants.TabIdEdit, Constants.TabDisplayNameEdit) },
                    { PaneType.WordInsert, new PaneClassInfo(PaneType.WordInsert, Constants.TabIdInsert, Constants.TabDisplayNameInsert) },
                    { PaneType.WordEdit, new PaneClassInfo(PaneType.WordEdit, Constants.TabIdEdit, Constants.TabDisplayNameEdit) },
                    { PaneType.ExcelDetail, new PaneClassInfo(PaneType.ExcelDetail, Constants.TabIdDetail, Constants.TabDisplayNameDetail) },
                    { PaneType.WordDetail, new PaneClassInfo(PaneType.WordDetail, Constants.TabIdDetail, Constants.TabDisplayNameDetail) },
                    { PaneType.PowerPointDetail, new PaneClassInfo(PaneType.PowerPointDetail, Constants.TabIdDetail, Constants.TabDisplayNameDetail) },
                    { PaneType.Troubleshooting, new PaneClassInfo(PaneType.Troubleshooting, Constants.TabIdTroubleshooting, Constants.TabDisplayNameTroubleshooting) },
                    { PaneType.Debug, new PaneClassInfo(PaneType.Debug, Constants.TabIdDebug, Constants.TabDisplayNameDebug) },
                    { PaneType.OutlookMain, new PaneClassInfo(PaneType.OutlookMain, Constants.TabIdOutlookMain, Constants.TabDisplayNameOutlookMain) },
                    { PaneType.PowerPointPitchly, new PaneClassInfo(PaneType.PowerPointPitchly, Constants.TabIdPitchly, Constants.TabDisplayNamePitchly) },
                    { PaneType.CloudRefresh, new PaneClassInfo(PaneType.CloudRefresh, Constants.TabIdCloudRefresh, Constants.TabDisplayNameCloudRefresh) }
                };
            }
        }

        /// <summary>
        /// Definition of pane aesthetics.
        /// </summary>
        public struct PaneClassInfo
        {
            /// <summary>
            /// Constructor.
            /// </summary>
            /// <param name="type">Pane type.</param>
            /// <param name="id">Pane ID.</param>
            /// <param name="displayName">Text appearing in the header of the pane.</param>
            public PaneClassInfo(PaneType type, string id, string displayName)
            {
                // The ID is not unique per type: Excel, Word and PowerPoint insert panes all share
                // Constants.TabIdInsert, and the edit and detail panes likewise share their IDs.
                this.Id = id;
                this.PType = type;
                this.DisplayName = displayName;
            }

            /// <summary>
            /// Pane ID.
            /// </summary>
            public string Id;

            /// <summary>
            /// Display name.
            /// </summary>
            public string DisplayName;

            /// <summary>
            /// Pane type.
            /// </summary>
            public PaneType PType;
        }

        /// <summary>
        /// Valid pane types
        /// </summary>
        public enum PaneType
        {
            /// <summary>
            /// Excel insert tab.
            /// </summary>
            ExcelInsert,

            /// <summary>
            /// PowerPoint insert tab.
            /// </summary>
            PowerPointInsert,

            /// <summary>
            /// Word insert tab.
            /// </summary>
            WordInsert,

            /// <summary>
            /// Excel edit tab.
            /// </summary>
            ExcelEdit,

            /// <summary>
            /// PowerPoint edit tab.
            /// </summary>
            PowerPointEdit,

            /// <summary>
            /// Word edit tab.
            /// </summary>
            WordEdit,

            /// <summary>
            /// Excel detail tab.
            /// </summary>
            ExcelDetail,

            /// <summary>
            /// Word detail tab.
            /// </summary>
            WordDetail,

            /// <summary>
            /// PowerPoint detail tab.
            /// </summary>
            PowerPointDetail,

            /// <summary>
            /// Helper pane.
            /// </summary>
            Troubleshooting,

            /// <summary>
            /// Developer console.
            /// </summary>
            Debug,

            /// <summary>
            /// Outlook main tab.
            /// </summary>
            OutlookMain,

            /// <summary>
            /// PowerPoint Pitchly tab.
            /// </summary>
            PowerPointPitchly,

            /// <summary>
            /// Cloud and Refresh tab.
            /// </summary>
            CloudRefresh,

            /// <summary>
            /// OI remote tab.
            /// </summary>
            OIRemote,
        }

        /// <summary>
        /// Creates a list of pane objects for the manager's TPL based on a list of pane types.
        /// </summary>
        /// <param name="list">List of pane types to be placed in the task lane.</param>
        /// <returns>A list of instances of panes.</returns>
        public static List<HostableControl> PaneListFromPaneTypes(IEnumerable<PaneType> list)
        {
            // The capacity of 10 is only a starting size; the list grows as more panes are added.
            var control = new List<HostableControl>(10);

            foreach (PaneType p in list)
            {
                // One OIRemote entry expands into one control per valid sidebar feature, so the
                // result can hold zero or many panes for that entry.
                if (p == PaneType.OIRemote)
                {
                    control.AddRange(OiRemoteSidebarFeatureControlFactory.CreateOiRemoteSidebarControls());
                    continue;
                }

                // With no feature ID given, any OIRemote type reaching NewPaneOfType would look up
                // a null ID, so that type is handled by the branch above instead.
                HostableControl newPane = NewPaneOfType(p);
                if (newPane != null)
                {
                    control.Add(newPane);
                }
            }

            // The count includes the expanded OIRemote panes, so it can differ from the number of
            // requested types.
            TPLogger.Info(control.Count + " pane(s) discovered");
            return control;
        }

        /// <summary>
        /// Creates a list of lightweight pane wrappers specifically for container testimony purposes.<br />
        /// The control is not actually fully instantiated or even WPF-capable.
        /// </summary>
        /// <param name="paneTypes">Enumerated list of pane types.</param>
        /// <returns>List of pane wrappers.</returns>
        public static List<HostableControl> PaneWrappersFromPaneTypes(IEnumerable<PaneType> paneTypes)
        {
            // Unlike PaneListFromPaneTypes, no pane control is constructed here; only ID, type and
            // display name are captured.
            var control = new List<HostableControl>();
            foreach (PaneType paneType in paneTypes)
            {
                if (paneType == PaneType.OIRemote)
                {
                    control.AddRange(OiRemoteSidebarFeatureControlFactory.CreateOiRemoteSidebarControlWrappers());
                    continue;
                }

                // Throws KeyNotFoundException for any type missing from PaneClassDictionary;
                // OIRemote is the only one and it is handled above.
                control.Add(new HostableControlWrapper(PaneClassDictionary[paneType]));
            }

            TPLogger.Info(control.Count + " pane(s) discovered");
            return control;
        }

        /// <summary>
        /// Creates a new pane from the types available.
        /// </summary>
        /// <param name="paneType">Pane type.</param>
        /// <param name="oiRemoteFeatureID">OI Remote feature ID that <see cref="PaneType.OIRemote"/> panes use to create the pane.</param>
        /// <returns>Instance of a pane.</returns>
        public static HostableControl NewPaneOfType(PaneType paneType, string oiRemoteFeatureID = null)
        {
            switch (paneType)
            {
                case PaneType.ExcelDetail:
                    return NewExcelDetailControl();
                case PaneType.PowerPointDetail:
                    return NewPowerPointDetailControl();
                case PaneType.WordDetail:
                    return NewWordDetailControl();

                case PaneType.ExcelInsert:
                    return NewExcelInsertControl();
                case PaneType.PowerPointInsert:
                    return NewPowerPointInsertControl();
                case PaneType.WordInsert:
                    return NewWordInsertControl();

                case PaneType.ExcelEdit:
                    return NewExcelEditControl();
                case PaneType.PowerPointEdit:
                    return NewPowerPointEditControl();
                case PaneType.WordEdit:
                    return NewWordEditControl();

                case PaneType.Troubleshooting:
                    return NewTroubleshootingControl();
                case PaneType.Debug:
                    return NewDebugControl();
                case PaneType.OutlookMain:
                    return NewOutlookControl();
                case PaneType.PowerPointPitchly:
                    return NewPowerPointPitchlyControl();
                case PaneType.CloudRefresh:
                    return NewCloudRefreshControl();
                // Needs the feature ID; the DelayLoadPaneViewModel path supplies it from the
                // wrapper's ID.
                case PaneType.OIRemote:
                    return NewOIRemoteControl(oiRemoteFeatureID);
            }

            // Reached only for enum values not listed in the switch, for example an integer cast
            // to PaneType.
            throw new ApplicationException("Unknown pane type:" + paneType.ToString());
        }

        private static HostableControl NewExcelDetailControl() => new ExcelDetailControl();

        private static HostableControl NewPowerPointDetailControl() => new PowerPointDetailControl();

        private static HostableControl NewWordDetailControl() => new WordDetailControl();

        private static HostableControl NewExcelInsertControl() => new ExcelInsertControl();

        private static HostableControl NewPowerPointInsertControl() => new PowerPointInsertControl();

        private static HostableControl NewWordInsertControl() => new WordInsertControl();

        private static HostableControl NewExcelEditControl() => new ExcelEditControl();

        private static HostableControl NewPowerPointEditControl() => new PowerPointEditControl();

        private static HostableControl NewWordEditControl() => new WordEditControl();

        private static HostableControl NewTroubleshootingControl() => new TroubleControl();

        private static HostableControl NewDebugControl() => new DebugControl();

        private static HostableControl NewOutlookControl() => new OutlookMainControl();

        private static HostableControl NewPowerPointPitchlyControl() => new PitchlySidebarControl();

        private static HostableControl NewCloudRefreshControl() => new CloudRefresh();

        /// <summary>
        /// Blocks the calling thread on the async lookup with .Result; when called on the UI
        /// thread, a continuation that needs that thread would wait forever.
        /// </summary>
        private static HostableControl NewOIRemoteControl(string featureID) => new OiRemoteSidebarControl(OiRemoteFeatureDefinitionStore.GetFeatureByIdAsync(featureID).Result);

        /// <summary>
        /// Static initializer order matters: this store must be created before the factory property
        /// below, which captures it.
        /// </summary>
        private static FeatureDefinitionStore OiRemoteFeatureDefinitionStore { get; } = new FeatureDefinitionStore(OfficeApplicationGlobals.Instance);

        private static OiRemoteSidebarFeatureControlFactory OiRemoteSidebarFeatureControlFactory { get; } = new OiRemoteSidebarFeatureControlFactory(OiRemoteFeatureDefinitionStore);
    }
}
