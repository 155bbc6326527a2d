using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Utilities.Office.Outlook;
using BelreVo.TaskPane.FuelService.Models;

namespace BelreVo.TaskPane.Panes.OutlookMain.Models
{
    /// <summary>
    /// Model that maps reports states to their respective report classes.
    /// </summary>
    public class ReportStateMapping
    {
        // FUEL results data
        private readonly ReportStates _reportStates;
        private readonly IList<OutlookStandardPanelEntityInfo> _entityInfoList;
        
        // Internal data structures
        private readonly Dictionary<ReportSupportedKeys, ReportsSupportedFlags> _entityReportSupportFlags;
        private readonly IList<OutlookStandardPanelReportClass> _reportClasses;
        private readonly Dictionary<string, int> _reportClassIndexes;

        /// <summary>
        /// List of report class names
        /// </summary>
        public List<string> ReportClassNames
        {
            get
            {
                List<string> reportClassNames = new List<string>(_reportClasses.Count);
                foreach(OutlookStandardPanelReportClass reportClass in _reportClasses)
                {
                    reportClassNames.Add(reportClass.Name);    
                }
                return reportClassNames;
            }
        }

        /// <summary>
        /// Only these two window types are accepted; any other key is rejected by the lookup
        /// methods.
        /// </summary>
        private readonly IList<OutlookHandleType> _possibleHandeTypes = new List<OutlookHandleType>() { OutlookHandleType.EMAIL_WINDOW_TYPE, OutlookHandleType.MESSAGE_WINDOW_TYPE };

        /// <summary>
        /// Parameterized constructor that sets the private objects
        /// </summary>
        /// <param name="reportStates">FUEL receipt for report states</param>
        /// <param name="entityInfoList">FUEL receipt for entity info</param>
        /// <param name="reportClasses">FUEL receipt for report classes</param>
        public ReportStateMapping(ReportStates reportStates, IList<OutlookStandardPanelEntityInfo> entityInfoList, IList<OutlookStandardPanelReportClass> reportClasses)
        {
            _reportStates = reportStates;
            _entityInfoList = entityInfoList;

            _entityReportSupportFlags = new Dictionary<ReportSupportedKeys, ReportsSupportedFlags>();
            
            // Create an index mapping of report classes to the list indexes in case the mapping changes
            _reportClassIndexes = new Dictionary<string, int>();
            _reportClasses = reportClasses;
            // Duplicate report class names make Add throw, so each class name must be unique in
            // the list.
            for (int index = 0; index < reportClasses.Count; ++index)
            {
                _reportClassIndexes.Add(reportClasses[index].Name, index);
            }
        }

        /// <summary>
        /// Returns the report class associated with the passed in name
        /// </summary>
        /// <param name="reportClassName">report class name</param>
        /// <returns>Report class or null if given report class doesn't exist</returns>
        public OutlookStandardPanelReportClass GetReportClass(string reportClassName)
        {
            // A null name makes ContainsKey throw here, unlike GetReportClassIndex which returns
            // -1 for null or empty.
            if(!_reportClassIndexes.ContainsKey(reportClassName))
            {
                return null;
            }
            int reportClassIndex = _reportClassIndexes[reportClassName];
            return _reportClasses[reportClassIndex];
        }

        /// <summary>
        /// Returns the report class index of the passed in name
        /// </summary>
        /// <param name="reportClassName">report class name</param>
        /// <returns>Report class index or -1 if given report class doesn't exist</returns>
        public int GetReportClassIndex(string reportClassName)
        {
            if (string.IsNullOrEmpty(reportClassName) || !_reportClassIndexes.ContainsKey(reportClassName))
            {
                return -1;
            }

            return _reportClassIndexes[reportClassName];
        }

        /// <summary>
        /// Returns the title of the report class as teh title bar of the browser
        /// </summary>
        /// <param name="reportClassName">report class name</param>
        /// <returns>browser title or null if given report class doesn't exist</returns>
        public string GetBrowserTitle(string reportClassName)
        {
            if (!_reportClassIndexes.ContainsKey(reportClassName))
            {
                return null;
            }

            int reportClassIndex = _reportClassIndexes[reportClassName];
            return _reportClasses[reportClassIndex].BrowserTitle;
        }

        /// <summary>
        /// Returns if the IDWidget should be visible for the report
        /// </summary>
        /// <param name="reportClassName">report class name</param>
        /// <returns>IDWidget visibility state or true if given report class doesn't exist</returns>
        public bool GetIDWidgetVisible(string reportClassName)
        {
            // Unknown report classes default to showing the widget.
            if (!_reportClassIndexes.ContainsKey(reportClassName))
            {
                return true;
            }

            int reportClassIndex = _reportClassIndexes[reportClassName];
            return _reportClasses[reportClassIndex].RequiresIDWidget;
        }

        /// <summary>
        /// Gets the report lookup flags for the given category and window
        /// </summary>
        /// <param name="key">A ReportSupportedKeys object that contains a logon key to a dictionary and the custom object within.</param>
        /// <returns>The flag or null if given category doesn't exist</returns>
        public ReportsSupportedFlags GetReportSupportFlags(ReportSupportedKeys key)
        {
            if (_reportStates == null || _entityInfoList == null ||
                key == null || key.CategoryName == null || !_possibleHandeTypes.Contains(key.WindowType))
            {
                return null;
            }

            //If the report supported flags have already been calculated, just return them
            if(_entityReportSupportFlags.ContainsKey(key))
            {
                return _entityReportSupportFlags[key];
            }

            // Find the entity info
            ReportsSupportedFlags ret = null;
            // Category names match by exact ordinal equality; an entity with a null Name makes
            // this throw.
            OutlookStandardPanelEntityInfo entityInfo = _entityInfoList.FirstOrDefault(info => info.Name.Equals(key.CategoryName));
            
            // If entity info is found, process it
            if (entityInfo != null)
            {
                // Shares the class-name index map, so each flag bit equals the report class's list
                // position.
                ret = new ReportsSupportedFlags(_reportClassIndexes);
                int reportClassCount = _reportClasses.Count;
                for (int index = 0; index < reportClassCount; ++index)
                {
                    // Message windows read the inspector keys and all other accepted windows read
                    // the normal keys; either array must hold at least as many entries as there
                    // are report classes or the indexer throws.
                    var entityReportKeys = key.WindowType == OutlookHandleType.MESSAGE_WINDOW_TYPE ? entityInfo.InspectorReportKey : entityInfo.ReportKey;
                    string entityReportKey = entityReportKeys[index];
                    
                    // Some entities aren't required to supply all report classes
                    if (!string.IsNullOrEmpty(entityReportKey) && _reportStates.Contains(entityReportKey))
                    {
                        ret.MarkAsSupported(_reportClasses[index].Name);
                    }

                    // Check to see if the indexed report class is an entity searching tab and mark it accordingly
                    if (_reportClasses[index].IsTabAlwaysSelectable)
                    {
                        ret.MarkAsTabAlwaysSelectable(_reportClasses[index].Name);
                    }
                }

                _entityReportSupportFlags.Add(key, ret);
            }
            else
            {
                // Caching null stops repeated scans for a category that is not in the entity list.
                _entityReportSupportFlags.Add(key, null);
            }
            return ret;
        }

        /// <summary>
        /// Determines whether or not a report class is provided in the current state mapping (FUEL response)
        /// </summary>
        /// <param name="reportClass">String containing report class name</param>
        /// <returns>True if the report class provided. False otherwise</returns>
        public bool ReportClassProvided(string reportClass)
        {
            if (!_reportClassIndexes.ContainsKey(reportClass))
            {
                return false;
            }

            foreach(OutlookStandardPanelEntityInfo entityInfo in _entityInfoList)
            {
                foreach(OutlookHandleType windowType in _possibleHandeTypes)
                {
                    ReportSupportedKeys supportedKeys = new ReportSupportedKeys(entityInfo.Name, windowType);
                    ReportsSupportedFlags supportedFlags = GetReportSupportFlags(supportedKeys);
                    // Every entity name here comes from the list itself, so the flags are found
                    // and not null as long as the report states are set.
                    if(supportedFlags.IsSupported(reportClass))
                    {
                        return true;
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// Retrieves the report state object for the specified category, window type, and class name (report page name) combination
        /// </summary>
        /// <param name="key">A ReportSupportedKeys object that contains a logon key to a dictionary and the custom object within.</param>
        /// <param name="reportClass">Report class that will contain state signals</param>
        /// <returns>A ReportState object that contains the state information for rendering report pages. null if report state isn't found</returns>
        public ReportState GetState(ReportSupportedKeys key, string reportClass)
        {
            if (key == null || key.CategoryName == null || !_possibleHandeTypes.Contains(key.WindowType) || 
                reportClass == null || _reportClassIndexes == null ||!_reportClassIndexes.ContainsKey(reportClass))
            {
                return null;
            }

            int classIndex = _reportClassIndexes[reportClass];
            ReportsSupportedFlags supportedFlags = GetReportSupportFlags(key);
            // Checking support first ensures the key read below is non-empty and has a saved
            // state.
            if (supportedFlags == null || !supportedFlags.IsSupported(reportClass))
            {
                return null;
            }

            OutlookStandardPanelEntityInfo entityInfo = _entityInfoList.FirstOrDefault(info => info.Name.Equals(key.CategoryName));
            if(entityInfo == null)
            {
                return null;
            }

            var entityKeys = key.WindowType == OutlookHandleType.MESSAGE_WINDOW_TYPE ? entityInfo.InspectorReportKey : entityInfo.ReportKey;

            // The report class index doubles as the position in the entity's key array, matching
            // the layout used when building the flags.
            string entityKey = entityKeys[classIndex];

            return _reportStates.Fetch(entityKey);
        }
    }
}
