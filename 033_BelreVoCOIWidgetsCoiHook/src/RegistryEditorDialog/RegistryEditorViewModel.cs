/*
 * Holds the fixed set of toggles the registry editor shows, in five groups. The groups are Office
 * applications, resource and logging flags, a crash-handler switch, per-component three-state
 * settings and a three-state app-domain setting. Every element is built with the one static
 * DialogEvents object and with suppressSave set to true. The view reads the groups through the
 * properties at the end of the class.
 */
using System.Collections.Generic;
using System.Windows.Controls;
using BelreVo.Platform.Dialogs;

namespace BelreVo.COIWidgets.CoiHook.RegistryEditorDialog
{
    /// <summary>Registry settings shown in the registry editor dialog.</summary>
    internal class RegistryEditorViewModel
    {
        /// <summary>
        /// The field is static, so all instances of this view model and all their elements share
        /// one events object, and RegistryEditor raises refresh on it directly. Static initializers
        /// run before any instance field initializer, so it is already set when the lists below are
        /// built.
        /// </summary>
        public static readonly SettingEvents DialogEvents = new SettingEvents();

        /// <summary>
        /// Five bool entries that share the "Setup\\Office" string and each pass true as their
        /// default.
        /// </summary>
        private readonly List<RegistryElementViewModel<bool>> _addinSettings = new List<RegistryElementViewModel<bool>>
        {
            new BinaryRegistryElement("Excel", "Setup\\Office", "Excel",true, DialogEvents, suppressSave:true),
            new BinaryRegistryElement("Word", "Setup\\Office", "Word",true, DialogEvents, suppressSave:true),
            new BinaryRegistryElement("PowerPoint", "Setup\\Office", "PowerPoint",true, DialogEvents, suppressSave:true),
            new BinaryRegistryElement("Outlook", "Setup\\Office", "Outlook",true, DialogEvents, suppressSave:true),
            new BinaryRegistryElement("OneNote", "Setup\\Office", "OneNote",true, DialogEvents, suppressSave:true),
        };

        /// <summary>
        /// Seven flags, and only the "OfficeFonixResource" entry passes true as its default. Some
        /// entries pass an extra string after the events object, which the others omit.
        /// </summary>
        private readonly List<RegistryElementViewModel<bool>> _resourceSettings = new List<RegistryElementViewModel<bool>>
        {
            new BinaryRegistryElement("Exclude Atlas errors from the usage log", "Logging", "ExcludeErrorsFromUsageLog",false, DialogEvents, suppressSave:true),
            new BinaryRegistryElement("Turn on clear normal.dot(m) functionality", "CoiSettings", "ClearNormalDot", false, DialogEvents, "Sometimes fixes normal.dot(m) conflicts in Word", suppressSave:true),
            new BinaryRegistryElement("Turn off the FQL tracer bullet check", "OfficeIntegration","DeactivateIsFQLAliveCheck",false, DialogEvents, "Deactivate FQL tracer bullet check", suppressSave:true),
            new BinaryRegistryElement("Force Office resources from Fonix", "OfficeIntegration","ForceFonix",false, DialogEvents, "Force Office resources from Fonix", suppressSave:true),
            new BinaryRegistryElement("Get resources from Fonix", "OfficeIntegration","OfficeFonixResource",true, DialogEvents, suppressSave:true),
            new BinaryRegistryElement("Disable launching of .NET Error dialogs and Knowledge-base dialogs", "OfficeIntegration","DisableErrorDialogs", false, DialogEvents,  "Disable launching of .NET Error dialogs and Knowledge-base dialogs", suppressSave:true),
            new BinaryRegistryElement("Disable backup Office Menu", "OfficeIntegration","DisableBackupXml", false, DialogEvents, "Disable backup XML", suppressSave:true),
        };

        /// <summary>
        /// A single bool entry, kept in its own list and exposed through its own property apart
        /// from the resource flags.
        /// </summary>
        private readonly List<RegistryElementViewModel<bool>> _binaryLoadBehaviorSettings = new List<RegistryElementViewModel<bool>>
        {
            new BinaryRegistryElement("Enable Office Crash Handler", "OfficeIntegration", "EnableCrashHandler", true, DialogEvents,
                "Enable guarding parts of CoiDirector with the OfficeCrashHandler, which will create minidumps on structured exceptions", suppressSave:true),
        };

        /// <summary>
        /// Twelve three-state entries, each starting from Constants.DefaultTernaryComponent. They
        /// share "OfficeIntegration" and differ only in their label and third string.
        /// </summary>
        private readonly List<RegistryElementViewModel<TernaryElementSettings>> _componentSettings = new List<RegistryElementViewModel<TernaryElementSettings>>
        {
            new TernaryRegistryElement("LEO (=fds 2.0)", "OfficeIntegration", "LEOCoiHook.CoiHandler", DialogEvents, Constants.DefaultTernaryComponent,suppressSave:true),
            new TernaryRegistryElement("CLive (fdslive 2.0)", "OfficeIntegration", "FDSLIVE.RtdServer", DialogEvents, Constants.DefaultTernaryComponent,suppressSave:true),
            new TernaryRegistryElement("COI Widgets", "OfficeIntegration", "COIWidgetsCoiHook.CoiHandler", DialogEvents, Constants.DefaultTernaryComponent,suppressSave:true),
            new TernaryRegistryElement("Excel Connect", "OfficeIntegration", "XLLayer.EC", DialogEvents, Constants.DefaultTernaryComponent,suppressSave:true),
            new TernaryRegistryElement("Office Link", "OfficeIntegration", "BelreVoOfficeLink.OfficeLink", DialogEvents, Constants.DefaultTernaryComponent,suppressSave:true),
            new TernaryRegistryElement("Excel Link", "OfficeIntegration", "ExcelLink.FDSExcelLink", DialogEvents, Constants.DefaultTernaryComponent,suppressSave:true),
            new TernaryRegistryElement("SideBar", "OfficeIntegration", "TPCoiHook.CoiHandler", DialogEvents, Constants.DefaultTernaryComponent,suppressSave:true),
            new TernaryRegistryElement("Active Graph", "OfficeIntegration", "BelreVo.apwCharting", DialogEvents, Constants.DefaultTernaryComponent,suppressSave:true),
            new TernaryRegistryElement("Excel Active Fields", "OfficeIntegration", "BelreVo.apwXLAddIn", DialogEvents, Constants.DefaultTernaryComponent,suppressSave:true),
            new TernaryRegistryElement("Word/PowerPoint Active Fields", "OfficeIntegration", "BelreVo.apwDFSys", DialogEvents, Constants.DefaultTernaryComponent,suppressSave:true),
            new TernaryRegistryElement("Excel RalroMex VB6", "OfficeIntegration", "DMShimCommon.ShimXL", DialogEvents, Constants.DefaultTernaryComponent,suppressSave:true),
            new TernaryRegistryElement("Excel RalroMex .NET", "OfficeIntegration", "RensaLor.Dispatcher", DialogEvents, Constants.DefaultTernaryComponent,suppressSave:true),
        };

        /// <summary>
        /// Unlike the component entries, this one starts from Constants.DefaultTernaryLoadBehavior
        /// and passes three more strings: "Default", "Always Off" and "Always On".
        /// </summary>
        private readonly List<RegistryElementViewModel<TernaryElementSettings>> _ternaryLoadBehaviorSettings = new List<RegistryElementViewModel<TernaryElementSettings>>
        {
            new TernaryRegistryElement("Load .NET components in separate App Domain", "OfficeIntegration", "OfficeAppDomain", DialogEvents, Constants.DefaultTernaryLoadBehavior,"Default", "Always Off",
                "Always On",suppressSave:true),
        };

        /// <summary>
        /// All five lists are published only as IEnumerable, so binding code sees plain sequences
        /// without the List add and remove members.
        /// </summary>
        public IEnumerable<RegistryElementViewModel<bool>> AddinSettings => _addinSettings;

        public IEnumerable<RegistryElementViewModel<bool>> ResourceSettings => _resourceSettings;

        public IEnumerable<RegistryElementViewModel<bool>> BinaryLoadBehaviorSettings => _binaryLoadBehaviorSettings;

        public IEnumerable<RegistryElementViewModel<TernaryElementSettings>> ComponentSettings => _componentSettings;

        public IEnumerable<RegistryElementViewModel<TernaryElementSettings>> TernaryLoadBehaviorSettings => _ternaryLoadBehaviorSettings;

    }
}
