using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics.Contracts;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows;
using System.Xml.Serialization;
using log4net;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Utilities;
using BelreVo.Platform.WelleDor;
using BelreVo.Platform.WelleDor.Interop;
using BelreVo.Interop.WelleDorUnicode;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.General {
    #region Chart Wrapper
    /// <summary>
    /// Provides a wrapper around the actual FDSChartUnicode library for use in ICS
    /// </summary>
    /// <threadsafety static="true" instance="false"/>
    public sealed class ChartWrapper : IChartWrapper, IDisposable {
        private static readonly ILog Log = LogManager.GetLogger(typeof(ChartWrapper));

        //this string is used to label chart timings in the logs.
        private static readonly string FdsChartTimingToken = "FDS-CHART";

        #region Fields in Chart Wrapper

        private readonly WelleDorUnicode _chart;
        private ALVATECChartMenuManager _chartMenuManager;
        private readonly IStartupTimer _timer;
        private bool _isDisposed;

        public event EventHandler<SeriesDropEventArgs> SeriesDrop;
        public event EventHandler ReferenceLinePick;
        public event EventHandler<ReferenceLineDropEventArgs> ReferenceLineDrop;
        public event EventHandler<AnnotationDropEventArgs> AnnotationDrop;
        public event EventHandler<AnnotationTextChangedEventArgs> AnnotationTextChanged;
        public event EventHandler<TitleTextChangedEventArgs> TitleTextChanged;
        public event EventHandler<PickPointEventArgs> PickPoint;
        public event EventHandler<FormatterEventArgs> FormatterEvent;
        public event EventHandler<TrendEventArgs> Trend;
        public event EventHandler<PickEventArgs> Pick;
        public event EventHandler<CancelModeEventArgs> CancelMode;
        public event EventHandler ActionEvent;
        public event EventHandler ZoomUpdate;
        public event EventHandler<SliderDropEventArgs> SliderDrop;
        public event EventHandler<SliderPickEventArgs> SliderPick;
        public event EventHandler<KeyUpEventArgs> KeyUp;
        public event EventHandler<RButtonDownEventArgs> RButtonDown;
        public event EventHandler<UserMenuEventArgs> UserMenu;
        public event EventHandler<AxisChangedEventArgs> AxisChanged;
        public event EventHandler ZoomStart;

        public bool BlockRefreshes { get; set; }

        /// <summary>A stack of current checkpoint tokens used to detect errors issuing multiple overlapping checkpoints</summary>
        private Stack<CheckpointResult> _currentCheckpointToken = new Stack<CheckpointResult>();
        #endregion

        #region Constructors and Destructors
        /// <summary>
        /// The wrapper subscribes to the chart's raw events here. HandleChartEvents turns them into
        /// the typed events above.
        /// </summary>
        public ChartWrapper(WelleDorUnicode chart, IStartupTimer timer) {
            this._chart = chart;
            this._timer = timer;

            _chartMenuManager = new ALVATECChartMenuManager(this);
            this._chart.ChartEvent += OnChartEvent;
        }
        #endregion

        /// <summary>
        /// Uses StartupTimer.None when no timer is supplied.
        /// </summary>
        public ChartWrapper(WelleDorUnicode chart)
            : this(chart, StartupTimer.None) { }
        #region Methods

        public WelleDorUnicode GetUnderlyingChartObject() {
            return this._chart;
        }

        public ALVATECChartMenuManager MenuManager {
            get {
                return _chartMenuManager;
            }
        }

        public void ClearAll() {
            using (_timer.CreateSnapshotScopeGuard("Clearing all on FDSChart", FdsChartTimingToken)) {
                _chart.ClearAll();
            }
        }

        public void Refresh() {
            using (_timer.CreateSnapshotScopeGuard("Refreshing FDSChart", FdsChartTimingToken)) {
                // The check sits inside the timing scope, so a blocked refresh still records a
                // timing snapshot.
                if (BlockRefreshes) {
                    return;
                }

                _chart.Refresh();
            }
        }

        /// <summary>
        /// Synchronous drawing is only possible on the chart's dispatcher thread. Off that thread
        /// the chart is asked for an ordinary refresh instead.
        /// </summary>
        public void ForceSynchronousRefresh() {
            if (_chart.Dispatcher.CheckAccess()) {
                //the FDS chart doesn't allow you to specify if the draw should be done synchronously or not. The user can configure the chart to always draw synchronously; forcing 
                //the chart here will negate any WPF configuration
                _chart.IsRefreshSynchronous = true;
                // This goes through Refresh, so while BlockRefreshes is set nothing is drawn, even
                // though the flag is toggled.
                Refresh();
                _chart.IsRefreshSynchronous = false;
            }
            else {
                Log.Warn("Tried to do a synchronous refresh from the wrong thread");

                // more "correct" to invoke onto the dispatcher thread, but that could cause a deadlock.
                _chart.Refresh();
            }
        }

        /// <summary>returns a dictionary of slider name to slider value</summary> 
        public IEnumerable<KeyValuePair<string, double>> GetSliderInfo() {
            //get slider info from the chart object
            string[] sliders = ObjectAction<string[]>("", ActionFlags.None, "GetSliderList", "");

            var sliderInfo = new Collection<KeyValuePair<string, double>>();
            // create a row with the sliders in the first column, and their positions in the second one
            foreach (var sliderName in sliders) {
                // some objects will not have sliders, or use "" as a placeholder
                if (String.Empty == sliderName) {
                    continue;
                }

                // get the slider position
                string sliderPosAsString = ObjectAction<string>("", ActionFlags.None, "GetSliderFieldPosition", new[] { sliderName });
                var sliderPosAsDouble = Double.NaN;

                // if we found a slider, add it to the sliders config section
                if (Double.TryParse(sliderPosAsString, out sliderPosAsDouble)) {
                    sliderInfo.Add(new KeyValuePair<String, Double>(sliderName, sliderPosAsDouble));
                }
            }

            return sliderInfo;
        }

        public void SetSliderInfo(IEnumerable<KeyValuePair<string, double>> sliderInfo) {
            // The slider list is read once, before the loop. Sliders missing from it are added
            // before being moved.
            string[] existingSliders = ObjectAction<string[]>("", ActionFlags.None, "GetSliderList", "");

            foreach (var sliderPair in sliderInfo) {
                if (!existingSliders.Contains(sliderPair.Key)) {
                    ObjectAction("", ActionFlags.None, "AddSlider", new[] { sliderPair.Key });
                }
                MoveSlider(sliderPair.Key, sliderPair.Value);
            }
        }

        public void MoveSlider(string sliderName, double position) {
            // The position is converted with NaConvert before being sent as a string argument.
            var parms = new string[]{sliderName, NaConvert.Convert<string>(position)};
            ObjectAction("", ActionFlags.None, "MoveSlider", parms);
        }

        /// <summary>
        /// Sets the series quick label attributes to their default (off) value
        /// </summary>
        /// <param name="objName">the name of the series to turn off the quick labels for</param>
        private void ResetQuickLabel(string objName) {

            // Every quick label attribute is removed with a null value, whatever mode was set
            // before. This is how Off is applied.
            foreach(var label in (SeriesQuickLabelAttribute[])Enum.GetValues(typeof(SeriesQuickLabelAttribute))) {
                SetAttribute<string>(objName, SetFlags.RemoveValues, label.GetFdsAttribute(), null);
            }
        }

        public void SetQuickLabel(string seriesName, SeriesEndOfLineLabelsMode type) {
            using (_timer.CreateSnapshotScopeGuard("Setting quick label", FdsChartTimingToken)) {
                // Only the empty string is skipped here. A null name is passed on to the chart.
                if (seriesName == string.Empty) {
                    // Possibly a callout series - ignore.
                    return;
                }

                // Custom mode is silently ignored rather than rejected.
                if (type.ModeSentToChart == EndOfLineLabelsType.Custom) {
                    // Don't want to throw an exception here; just ignore it.
                    return;
                }

                if (type.ModeSentToChart == EndOfLineLabelsType.None) {
                    ResetQuickLabel(seriesName);
                    return;
                }

                // Append and remove together make this a batch call, which SetAttributes requires.
                SetAttributes(seriesName, SetFlags.AppendValues | SetFlags.RemoveValues, type.GetQuickLabelData());
            }
        }

        /// <summary>Retrieves the current value of a chart label</summary>
        public string GetLabelAt(string objName, LabelLocation location, LabelPosition position) {
            using (_timer.CreateSnapshotScopeGuard("Getting label at", FdsChartTimingToken)) {
                ChartAttribute attr = GetLabelAttribute(objName, location, position);

                // GetLabel is one of the few fds chart calls that can return a value of "", FDEF/chart 
                // have some issues with refetching the object label (it got fractured when chart moved
                // into pl code)
                return this.GetAttribute<string>(attr.ObjectName, GetFlags.GET_NO_FLAGS, attr.AttributeName) ?? string.Empty;
            }
        }

        /// <summary>
        /// Provides a utility to convert a LabelPosition and LabelLocation into a ChartAttribute
        /// </summary>
        /// <seealso cref="ChartWrapper.SetLabelAt(string,BelreVo.Platform.Application.ICS.General.LabelLocation,BelreVo.Platform.Application.ICS.General.LabelPosition,string)"/>
        /// <seealso cref="ChartWrapper.GetLabelAt"/>
        public static ChartAttribute GetLabelAttribute(string objName, LabelLocation location, LabelPosition position) {
            // Each enum value carries the chart's attribute fragment. The full attribute name is
            // location + position + "Text".
            string locationString = location.GetAttribute<FdsAttribute>().FdsAttributeName;
            string positionString = position.GetAttribute<FdsAttribute>().FdsAttributeName;

            // oddly enough, the FDS chart doesn't accept "footer center" it must be on the right or left
            if (location == LabelLocation.Footer && position != LabelPosition.Center) {
                positionString = position == LabelPosition.Right
                    ? LabelPosition.Right.GetAttribute<FdsAttribute>().FdsAttributeName
                    : LabelPosition.Left.GetAttribute<FdsAttribute>().FdsAttributeName;
            }

            return new ChartAttribute {
                AttributeName = locationString + positionString + "Text",
                ObjectName = objName
            };
        }

        /// <summary>
        /// Gets if a chart label location is visible or not
        /// </summary>
        /// <seealso cref="ChartWrapper.SetLabelLocationVisible(string,BelreVo.Platform.Application.ICS.General.LabelLocation,bool)"/>
        public bool GetLabelLocationVisible(string objName, LabelLocation location) {
            string locationString = location.GetAttribute<FdsAttribute>().FdsAttributeName;

            string ret = ( this.GetAttribute<string>(objName, GetFlags.GET_NO_FLAGS, locationString) ?? string.Empty );
            // Only the exact string "True" counts as visible. A null result, an empty string or
            // any other casing reads as hidden.
            return ret == "True";
        }

        /// <summary>
        /// Attributes are grouped so the chart gets one batch call per object, each item formatted
        /// as "Name=Value". For example, two attributes of object "p1" become one call with ["A=1",
        /// "B=2"].
        /// </summary>
        public void SetPropertiesToChart(IEnumerable<ChartAttribute> propsToSet) {
            using (_timer.CreateSnapshotScopeGuard("Setting properties to FDSChart", FdsChartTimingToken)) {
                // the FdsGraph api defines SetAttribute overloads for single attributes and SetAttributes(the plural variety) for multiple ones.
                // we need to group the attributes by object so that we can call the right overload on the right object.
                var groupedByObject = propsToSet.GroupBy(attr => attr.ObjectName).Select(
                    group => new {ObjectName = group.Key, Attrs = new List<string>(group.Select(pair => new StringBuilder(pair.AttributeName).Append("=").Append(pair.AttributeValue).ToString()))});

                foreach(var objectAndAttrs in groupedByObject) {
                    // FullyQualified is added here; RemovePropertiesFromChart below uses it too.
                    SetAttributes(objectAndAttrs.ObjectName, SetFlags.AppendValues | SetFlags.FullyQualified, objectAndAttrs.Attrs);
                }
            }
        }

        public void RemovePropertiesFromChart(IEnumerable<ChartAttribute> propsToRemove) {
            using (_timer.CreateSnapshotScopeGuard("Removing properties from FDSChart", FdsChartTimingToken)) {
                foreach(var attr in propsToRemove) {
                    // Each attribute is removed with its own call, one attribute at a time.
                    SetAttribute<string>(attr.ObjectName, SetFlags.RemoveValues | SetFlags.FullyQualified, attr.AttributeName, attr.AttributeValue);
                }
            }
        }

        /// <summary>sets the chart text at a label location</summary>
        public void SetLabelAt(string objName, LabelLocation location, LabelPosition position, string labelText) {
            using (_timer.CreateSnapshotScopeGuard("Setting label at", FdsChartTimingToken)) {
                ChartAttribute attr = GetLabelAttribute(objName, location, position);
                attr.AttributeValue = labelText;
                this.SetAttribute(attr.ObjectName, SetFlags.None, attr.AttributeName, attr.AttributeValue);
            }
        }

        /// <summary>Sets the visibility of a chart label at a location</summary>
        public void SetLabelLocationVisible(string objName, LabelLocation location, bool visible) {
            using (_timer.CreateSnapshotScopeGuard("Setting label", FdsChartTimingToken)) {
                // The chart takes visibility as the strings "True" and "False", which
                // GetLabelLocationVisible compares against.
                string labelVisible = visible ? "True" : "False";
                string locationString = location.GetAttribute<FdsAttribute>().FdsAttributeName;

                this.SetAttribute(objName, SetFlags.None, locationString, labelVisible);
            }
        }

        /// <summary>
        /// Checkpoints nest: each Begin pushes a fresh token, and the matching End must pass back
        /// that same instance. The StateCheckpoint action is issued twice per checkpoint, once here
        /// to start it and once in EndGetCheckpoint to collect its XML.
        /// </summary>
        public ICheckpointResult BeginGetCheckpoint() {
            using (_timer.CreateSnapshotScopeGuard("Clearing checkpoint XML", FdsChartTimingToken)) {
                // Push before the chart call, so the token is already on the stack when Peek
                // returns it below.
                _currentCheckpointToken.Push(new CheckpointResult());
                // there are some older charts that cannot handle a checkpoint that has an argument (FDBZ-12467);
                // if we are including arguments, sadly, we must give a null array argument.
                this.ObjectAction<string>("", ActionFlags.None, "StateCheckpoint", null);
            }

            return _currentCheckpointToken.Peek();
        }

        public void EndGetCheckpoint(ICheckpointResult result) {
            // The stack is popped before the tokens are compared, so a mismatched token still
            // removes the top entry before the exception is thrown.
            var currentCheckpoint = _currentCheckpointToken.Pop();
            if (!ReferenceEquals(result, currentCheckpoint)) {
                throw new InvalidOperationException("Ended the checkpoint with a different token than the one issued");
            }

            using (_timer.CreateSnapshotScopeGuard("Getting checkpoint XML", FdsChartTimingToken)) {
                // This second StateCheckpoint call returns the checkpoint XML, which is stored on
                // the token the caller already holds.
                currentCheckpoint.CheckpointXML = ObjectAction<string>("", ActionFlags.None, "StateCheckpoint", null);
            }
        }

        public void SetAppMenu(int menuID) {

            // menuID indexes the menu manager's XML collection. The fragment is wrapped in the
            // FDSChartMenu root element that the global set action expects.
            string xml = @"<FDSChartMenu>" + this.MenuManager.GetMenuXml()[menuID] + "</FDSChartMenu>";
            SetAppMenu(xml);
        }

        /// <summary>
        /// The string must already be a complete FDSChartMenu document. It is formatted by
        /// Util.FormatMenuArgs before being sent.
        /// </summary>
        public void SetAppMenu(string xml) {
            using (_timer.CreateSnapshotScopeGuard("Getting checkpoint XML", FdsChartTimingToken)) {
                #region Important notes about setting the app menu
                // note that we use a "global" set app menu command here. we also need to pass in right base menu xml
                // that replaces the old base menu from the default dp (which appears to be why the chart was crashing  before)
                //
                // 1.) we must call this method to set the app menu on the chart, the
                // FDSChartMenu property should remain exclusively uninvoked or set without a draw style attribute(this does nothing since we use
                // onpopup to detect when we want the menu be shown), or set with a draw style attribute.  for some reason
                // the dps we use right now have an empty FDSChartMenu property, and we must overwrite them using this method
                //
                // 2.) this should be formatted like this:
                // <FDSChartMenu>...</FDSChartMenu>
                // 
                // 3.) basically, multiple callouts are used within the xml in the chart, loosely speaking, we use
                // FDSChartMenuItem callouts for interactive menu items.  We use the following callout types for non
                // interactive menu items:  FDSChartMenuSeparator and FDSChartMenuHeader
                //
                // 4.) to dynamically add menu items, youd use this method and call ChartWrapper.SetAppMenu("gbstring")
                // after youve set the text of the menu items via ChartWrapper.SetAttribute("objectid", SetFlags.None,
                // mychangedproperty, "Modification"), this will bind the chart event with the double quote
                // delimited text "userm,menu,x,y,z" where x is menu item id, y is the series id, z is the 0 based series index
                //
                #endregion
                ObjectAction("", ActionFlags.None, "GlobalSetAppMenu", Util.FormatMenuArgs(xml));
            }
        }

        /// <summary>
        /// alternative API to SetAttributes that allows multiple and distinct object attribute changes to be run
        /// in a single call. the chart asks that you avoid creating too many of these calls (e.g. use them in a
        /// batch) as there is overhead per call.
        /// </summary>
        public void SetBatchAttributes(IEnumerable<ChartAttribute> attrs) {
            using (_timer.CreateSnapshotScopeGuard("Setting batch attributes", FdsChartTimingToken)) {        
                // sadly GroupBy is implemented lazily-evaluating, not greedy, so we need to force an evaluation
                // at this point to compel it to actually call the method we're mapping.
                foreach (var grp in attrs.GroupBy(x => x.ObjectName)) {
                    // Each group's items are formatted as "Name=Value" before the call, the same
                    // as in SetPropertiesToChart, but here with append and remove flags.
                    var attrStrings = grp.Select(att => (att.AttributeName + "=" + att.AttributeValue));
                    SetAttributes(grp.Key,
                                  SetFlags.AppendValues | SetFlags.RemoveValues,
                                  attrStrings.ToArray());
                }
            }
        }

        /// <summary>adds an object to the chart and gives it a name</summary>
        public void AddObject<T>(string objectName, ObjectType objectType, AddFlags flags,
                                 string objectLabel, IEnumerable<T> data) {
            using (_timer.CreateSnapshotScopeGuard(String.Format("Adding object to FDSChart: {0}", objectName), FdsChartTimingToken)) {
                T[] dataArr = null;
                if (data != null) {
                    dataArr = data.ToArray();
                }
                _chart.AddObject(objectName, objectType, flags, objectLabel, dataArr);
            }
        }

        /// <summary>adds an object to the chart and gives it a name</summary>
        public void AddObject(string objectName, ObjectType objectType, AddFlags flags, string objectLabel) {
            using (_timer.CreateSnapshotScopeGuard(String.Format("Adding object to FDSChart: {0}", objectName), FdsChartTimingToken)) {
                _chart.AddObject(objectName, objectType, flags, objectLabel, null);
            }
        }

        /// <summary>brings the chart into compliance with the line up/down contract: the chart must delete the named object</summary>
        public void DeleteObject(string objectName, DeleteFlags flags) {
            using (_timer.CreateSnapshotScopeGuard(String.Format("Deleting object on FDSChart: {0}", objectName), FdsChartTimingToken)) {
                _chart.DeleteObject(objectName, flags);
            }
        }

        /// <summary>brings the chart into compliance with the line up/down contract: the chart must remove the series from the named plot</summary>
        public void ClearObject(string objectName, ClearFlags flags) {
            using (_timer.CreateSnapshotScopeGuard(String.Format("Clearing object on FDSChart: {0}", objectName), FdsChartTimingToken)) {
                // note that the object name is special in this case, and is actually a concatenation of the child parent list;
                // the snippet below is a bit misleading in this regard.
                _chart.ClearObject(objectName, flags);
            }
        }

        /// <summary>
        /// sets a child (series) into a parent (plot); this method will throw if you haven't created the objects using <see cref="ChartWrapper.AddObject"/>
        /// </summary>
        /// <param name="parentName">the name of the target object, on which we should inherit the child</param>
        /// <param name="childName">the child that you want to inherit</param>
        /// <param name="flags">bitfield of <see cref="ChildFlags"/> values to control inheritance</param>
        /// <exception cref="System.ArgumentNullException">if <c>parentName</c> or <c>childName</c> is null</exception>
        public void SetChild(string parentName, string childName, ChildFlags flags) {
            using (_timer.CreateSnapshotScopeGuard("Setting child on FDSChart", FdsChartTimingToken)) {
                _chart.SetChild(parentName, childName, flags);
            }
        }

        /// <summary>
        /// sets children (series) into a parent (plot); throws in cases where the chart doesn't support it at that moment
        /// </summary>
        /// <param name="parentName">the name of the target object, on which we should inherit the children</param>
        /// <param name="childrenNames">the children that we are interested in using; will be added in order</param>
        /// <param name="flags">bitfield of <see cref="ChildFlags"/> values to control inheritance</param>
        /// <exception cref="System.ArgumentNullException">if <c>parentName</c> is null</exception>
        public void SetChildren(string parentName, IEnumerable<string> childrenNames, ChildFlags flags) {
            using (_timer.CreateSnapshotScopeGuard("Setting child on FDSChart", FdsChartTimingToken)) {
                // A null list is logged and ignored rather than passed on.
                if (childrenNames == null) {
                    Log.Info("Tried to add null children to chart");
                    return;
                }
                // we need to say exactly how many values are going to be used
                _chart.SetChild(parentName, childrenNames.ToArray(), flags);
            }

        }

        /// <summary>Sets children, taking into account newly added, modified, and removed children</summary>
        /// <remarks>
        /// ICS needs to be able to deal with unknown entries since we want to be able to have
        /// the capacity to support potential future changes to ics, such as supporting
        /// annotations.
        /// </remarks>
        public void GetAndSetChildren(string parentName, IEnumerable<string> childrenNamesFromDrawStyle, IEnumerable<string> unknownChartObjects) {
            
            // The children are concatenated in this order: draw style names, then the chart's
            // current children, then unknown objects. Names found in more than one source are
            // passed once per source.
            var curChildrenNames = childrenNamesFromDrawStyle;
            // A null result means the parent currently reports no children. In that case only the
            // other two sources are used.
            var chartChild = this.GetAttribute<List<string>>(parentName, GetFlags.GET_NO_FLAGS,"Children");
            
            // Apparently some charts come in the chart without children (FDBZ-11646), so
            // we need to check for null and act accordingly.
            if (chartChild != null) {
                curChildrenNames = curChildrenNames.Concat(chartChild);
            }

            // Need to preserve chart ids for any child objects we don't know about.
            if (unknownChartObjects != null) {
                curChildrenNames = curChildrenNames.Concat(unknownChartObjects);
            }
               

            // Nothing is enumerated until SetChildren materializes the concatenation with ToArray.
            SetChildren(parentName, curChildrenNames, ChildFlags.None);
        }

        /// <summary>
        /// unsets a child (series) from a parent (plot); this method will throw if you haven't created the objects using <see cref="ChartWrapper.AddObject"/>
        /// </summary>
        /// <param name="parentName">the name of the target object, on which we should remove the child</param>
        /// <param name="childName">the child that you no longer want inherited</param>
        /// <param name="flags">bitfield of <see cref="ChildFlags"/> values to control inheritance; irrelevant for this method</param>
        /// <exception cref="System.InvalidOperationException">if the <c>childName</c> was not set earlier onto this chart via <see cref="ChartWrapper.SetChild"/></exception>
        /// <exception cref="System.ArgumentNullException">if <c>parentName</c> or <c>childName</c> is null</exception>
        public void UnsetChild(string parentName, string childName, ChildFlags flags) {
            using (_timer.CreateSnapshotScopeGuard("Unsetting child on FDSChart", FdsChartTimingToken)) {
                _chart.UnsetChild(parentName, childName, flags);
            }
        }

        /// <summary>
        /// unsets children (series) from a parent (plot); throws in cases where the chart doesn't support it at that moment
        /// </summary>
        /// <param name="parentName">the name of the target object, on which we should inherit the children</param>
        /// <param name="childrenNames">the children that we are no longer interested in using; will be removed in order</param>
        /// <param name="flags">bitfield of <see cref="ChildFlags"/> values to control inheritance</param>
        /// <exception cref="System.InvalidOperationException">if we try to remove a parent that doesn't exist, or if the parent lacks a child to remove</exception>
        /// <exception cref="System.ArgumentNullException">if <c>parentName</c> is null</exception>
        public void UnsetChildren(string parentName, IEnumerable<string> childrenNames, ChildFlags flags) {
            using (_timer.CreateSnapshotScopeGuard("Unsetting multiple children on FDSChart", FdsChartTimingToken)) {
                // As with SetChildren, a null list is logged and ignored.
                if (childrenNames == null) {
                    Log.Info(string.Format("Tried to add null children to the chart. Parent: '{0}'", parentName));
                    return;
                }
                _chart.UnsetChild(parentName, childrenNames.ToArray(), flags);
            }
        }

        /// <summary>Sets an attribute on this chart object</summary>
        public void SetAttribute<T>(string objectName, SetFlags flags, string attributeName, T attributeValue) {
            using (_timer.CreateSnapshotScopeGuard(String.Format("Setting attribute {0} on object: {1}", objectName, attributeName),
                FdsChartTimingToken)) {
                // A single-attribute set must not use batch flags, and SetAttributes below
                // requires them. The two methods split the chart's SetAttribute call by flags.
                if (ChartHelpers.IsBatchFlags(flags)) {
                    throw new ArgumentException("invalid use of batch flags for SetAttribute", "flags");
                }
                _chart.SetAttribute(objectName, flags, attributeName, attributeValue);
            }
        }

        /// <summary>
        /// Sets multiple attributes with a single call to the chart; note that the attribute name-values are evaluated
        /// in order of this collection, and the evaluation will halt when FDSChart cannot parse an attribute structure
        /// in this list.
        /// </summary>
        public void SetAttributes(string objectName, SetFlags flags, IEnumerable<string> attributeNameValues) {
            using (_timer.CreateSnapshotScopeGuard(String.Format("Setting multiple attributes on FDSChart on object: {0}", objectName), FdsChartTimingToken)) {
                if (!ChartHelpers.IsBatchFlags(flags)) {
                    throw new ArgumentException("invalid use of non-batch flags for SetAttributes", "flags");
                }
                // A null sequence throws, while an empty one returns without calling the chart.
                if (attributeNameValues == null) {
                    throw new ArgumentNullException("attributeNameValues");
                }
                // The sequence is enumerated twice, by Any and by ToArray.
                if (!attributeNameValues.Any()) {
                    return;
                }

                // For a batch call the attribute name is empty, and the name-value pairs travel in
                // the array.
                _chart.SetAttribute(objectName, flags, String.Empty, attributeNameValues.ToArray());
            }
        }

        /// <summary>
        /// Sets multiple attributes with a single call to the chart; usage of this method is equivelant to:
        /// 
        /// SetAttributes(objectName, flags, FdsChartUtilities.GenerateAttributeList(attributeNameValues));
        /// </summary>
        public void SetAttributes(string objectName, SetFlags flags, IEnumerable<KeyValuePair<string, string>> attributeNameValues) {
            // Checked before formatting, so null fails here rather than inside
            // GenerateAttributeList.
            if (attributeNameValues == null) {
                throw new ArgumentNullException("attributeNameValues");
            }

            IEnumerable<string> formattedAttributes = FdsChartUtilities.GenerateAttributeList(attributeNameValues);
            SetAttributes(objectName, flags, formattedAttributes);
        }

        /// <summary>gets an attribute from the chart and attemps to cast it on a type specific basis; will not throw if the cast is not possible</summary>
        public T GetAttribute<T>(string objectName, GetFlags flags, string attributeName) {
            using (_timer.CreateSnapshotScopeGuard(String.Format("Getting attribute {0} on FDSChart object {1}", attributeName, objectName),
                FdsChartTimingToken)) {
                return ChartHelpers.MagicCast<T>(_chart.GetAttribute(objectName, flags, attributeName));
            }
        }

        /// <summary>
        /// Like <see cref="ChartWrapper.SetAttribute"/>, but designed for bringing the chart into compliance with the line up/down contract that requires cleanup
        /// </summary>
        /// <exception cref="ArgumentException">if <c>attributeName</c> is null or empty</exception>
        public void ResetAttribute(string objectName, string attributeName) {
            if (String.IsNullOrEmpty(attributeName)) {
                throw new ArgumentException("Invalid attribute name.", "attributeName");
            }

            // Delegates to the list form with one element, after rejecting null or empty names
            // that the list form does not check.
            ResetAttributes(objectName, new List<string> {attributeName});
        }

        /// <summary>
        /// Like <see cref="ChartWrapper.SetAttribute"/>, but designed for bringing the chart into compliance with the 
        /// line up/down contract that requires cleanup
        /// </summary>
        public void ResetAttributes(string objectName, IEnumerable<string> attributeNames) {
            using (_timer.CreateSnapshotScopeGuard("Resetting attributes on FDSChart", FdsChartTimingToken)) {
                // objectName is checked inside the timing scope, so a null name still records a
                // snapshot before throwing.
                if (objectName == null) {
                    throw new ArgumentNullException("objectName");
                }
                foreach (string attributeName in attributeNames) {
                    // A reset is an append, remove and add with an empty value, one chart call per
                    // attribute name.
                    _chart.SetAttribute(objectName, SetFlags.AppendValues | SetFlags.RemoveValues | SetFlags.AddOrAppend, attributeName, string.Empty);
                }
            }
        }

        /// <summary>Performs an action on a chart object</summary>
        public T ObjectAction<T>(string objectName, ActionFlags flags, string objectAction, object arg) {
            using (_timer.CreateSnapshotScopeGuard(String.Format("Object action {0} on FDSChart object {1}", objectAction, objectName),
                FdsChartTimingToken)) {
                T retVal = default(T);
                // Arguments are dispatched by type. Null and scalars pass through unchanged.
                // Reference-type arrays such as string[] also pass unchanged, because array
                // covariance lets them cast to object[]. Value-type arrays such as double[] or
                // int[] fail the object[] cast and go through the IEnumerable branch, where they
                // are boxed into a new object[].
                var argArr = arg as object[];
                // NULL IS INTENTIONALLY ALLOWED
                if (arg == null) {
                    retVal = (T)_chart.ObjectAction(objectName, flags, objectAction, null);
                } else if (argArr != null || arg is String || arg is double || arg is float || arg is int || arg is Int64) {
                    retVal = (T)_chart.ObjectAction(objectName, flags, objectAction, arg);
                } else if (arg.GetType().GetInterface(typeof(System.Collections.IEnumerable).Name) != null) {
                    object[] args = ((System.Collections.IEnumerable)arg).Cast<object>().ToArray();
                    retVal = (T)_chart.ObjectAction(objectName, flags, objectAction, args);
                } else {
                    // An unsupported argument type never reaches the chart. The call only logs a
                    // warning, and the caller gets default(T).
                    Log.Warn(String.Format("unknown argument type {0} to ObjectAction {1} on object {2}",
                        arg.GetType(), objectAction, objectName));
                }

                // Every result goes through MagicCast, so callers get default(T) rather than an
                // exception when the chart's value does not fit T.
                return ChartHelpers.MagicCast<T>(retVal);
            }
        }

        /// <summary>
        /// assumes the action returns no useful data
        /// </summary>
        /// <inheritdoc cref="ChartWrapper.ObjectAction{T}"/>
        public void ObjectAction(string objectName, ActionFlags flags, string objectAction, object arg) {
            this.ObjectAction<object>(objectName, flags, objectAction, arg);
        }
        
        /// <summary>
        /// Returns false at the first id the chart could not resolve, and then drawStyleNamesById
        /// is left unchanged. It is replaced only when every id resolves.
        /// </summary>
        public bool ResolveDrawStyleNames(IEnumerable<long> drawStyleIds,
                                          ref IDictionary<long, string> drawStyleNamesById) {
            using (_timer.CreateSnapshotScopeGuard("Resolving draw style names", FdsChartTimingToken)) {
                // drawStyleIds is enumerated twice, here and in the loop below, so it must yield
                // the same ids in the same order both times. Names are matched to ids by position.
                var drawStyleNames = ObjectAction<string[]>(String.Empty, ActionFlags.None,
                    "GetFriendlyDrawStyle", drawStyleIds.Select(x=>x.ToString()));
                if (drawStyleNames == null) {
                    throw new FdsChartInvalidResultException("ObjectAction: GetFriendlyDrawStyle");
                }

                // the FDSChart will actually return a bunch of empty strings if it can't resolve the draw style names
                var resultAccumulator = new Dictionary<long, string>();
                int i = 0;
                foreach (var id in drawStyleIds) {
                    var drawStyleName = drawStyleNames[i++];
                    if (String.IsNullOrEmpty(drawStyleName)) {
                        return false;
                    }
                    // The indexer assigns rather than adds, so a repeated id keeps the name from
                    // its last position instead of throwing.
                    resultAccumulator[id] = drawStyleName;
                }

                drawStyleNamesById = resultAccumulator;
                return true;
            }
        }

        /// <summary>Retrieves the user-friendly name for a draw style id</summary>
        /// <remarks>this method internally calls <see cref="ChartWrapper.ResolveDrawStyleNames"/></remarks>
        public bool ResolveDrawStyleName(long drawStyleId, ref string drawStyleName) {
            // Passes a one-element list and reads the single entry back. drawStyleName is touched
            // only on success.
            IDictionary<long, string> mapping = null;
            var ret = ResolveDrawStyleNames(new List<long> {drawStyleId}, ref mapping);
            if (ret) {
                drawStyleName = mapping[drawStyleId];
            }
            return ret;
        }

        public void AdjustDataPoints(string axisName, ref double[] currentLocations, double percentShift) {
            using (_timer.CreateSnapshotScopeGuard("Adjusting data points on FDSChart", FdsChartTimingToken)) {
                // The points are converted to normalized device coordinates, shifted there, and
                // converted back at the end, so the shift is a fraction of the axis rather than a
                // data amount.
                currentLocations = ObjectAction<double[]>(axisName, ActionFlags.None, "DataToScaleNDC", currentLocations);

                // max starts at 0.0, so it is never below zero, and for an empty array it stays 0.
                var max = 0.0;
                foreach (var d in currentLocations) {
                    max = Math.Max(max, d);
                }

                // A negative shift flips to positive only when it would push even the largest
                // point below zero. Example: points 0.2 and 0.3 with shift -0.5 give max 0.3 <
                // 0.5, so the shift becomes +0.5 and the results are 0.7 and 0.8. With shift -0.1
                // nothing flips, and the results are 0.1 and 0.2.
                if (max < -1.0 * percentShift) {
                    percentShift = -1.0 * percentShift;
                }

                // The index increment is checked, so an overflow throws instead of wrapping.
                for (var i = 0; i < currentLocations.Length; i = checked(i+1)) {
                    currentLocations[i] = currentLocations[i] + percentShift;
                }

                currentLocations = ObjectAction<double[]>(axisName, ActionFlags.None, "ScaleNDCToData", currentLocations);
            }
        }

        public void SetColorThresholdAttributes(string seriesID, string threshold) {
            using (_timer.CreateSnapshotScopeGuard("Setting color threshold on FDSChart", FdsChartTimingToken)) {

                var colorThreshold = new Dictionary<string, string> {
                    {"SeriesConditionalColorAutoUpdate", "true"},
                    {"SeriesConditionalColorProperty", threshold},
                    {"ColorIsIndex", "false"},
                    {"CycleColorIndex", "false"}
                };

                SetAttributes(seriesID, SetFlags.AddOrAppend, colorThreshold);
            }
        }

        /// <summary>
        /// Provides a convenient helper for the family of methods that use some variant of the chart's inlining ability 
        /// to produce images
        /// </summary>
        /// <param name="createImageObjAction">the ObjectAction keyword used for actually creating a specific image type</param>
        /// <seealso cref="ChartWrapper.CreatePdfStream"/>    
        private MemoryStream CreateImageStream(Size outputSize, int outputDpi, String createImageObjAction) {
            #region Contract Verifications
            // A null or empty action keyword throws ArgumentNullException either way.
            if (string.IsNullOrEmpty(createImageObjAction)) {
                throw new ArgumentNullException("createImageObjAction");
            }
            #endregion
            // Width, height and dpi are sent as strings, in that order.
            var chartActionArguments = new string[]{outputSize.Width.ToString(), outputSize.Height.ToString(), outputDpi.ToString()};
            byte[] imageData = ObjectAction<byte[]>(string.Empty, ActionFlags.None, createImageObjAction, chartActionArguments);

            // A null result from the chart is returned as a null stream. Callers must check for
            // it.
            if (imageData == null) {
                return null;
            }
            // The stream is read-only, but its buffer is publicly visible, so GetBuffer works on
            // it.
            return new MemoryStream(imageData, 0, imageData.Length, false, true);
        }

        /// <summary>Creates a pdf out of the chart and returns the stream for this pdf</summary>
        public MemoryStream CreatePdfStream(Size outputSize, int outputDpi) {
            return CreateImageStream(outputSize, outputDpi, "InlinePDF");
        }

        public void RenderToBitmap(SafeHBitmap bitmap) {
            #region Contract Verifications
            Contract.Requires(bitmap != null);
            #endregion

            // The bitmap handle is sent as a 32-bit int, followed by width, height and dpi. This
            // int[] reaches the chart as a boxed object[].
            var chartActionArgs = new [] { 
                bitmap.DangerousGetHandle().ToInt32(), 
                bitmap.Width, 
                bitmap.Height, 
                bitmap.DPI
            };
            
            ObjectAction(string.Empty, ActionFlags.None, "RenderToHBitmap", chartActionArgs);
        }

        /// <summary>Creates a bitmap out of the chart and returns the stream for this bitmap</summary>
        public MemoryStream CreateBitmapStream(Size outputSize, int outputDpi) {
            return CreateImageStream(outputSize, outputDpi, "InlineDIB");
        }

        /// <summary>Creates a metafile out of the chart and returns the stream for this metafile</summary>
        public MemoryStream CreateMetafileStream(Size outputSize, int outputDpi) {
            return CreateImageStream(outputSize, outputDpi, "InlineMetafile");
        }
        /// <summary>Creates an enhanced metafile out of the chart and returns the stream for this enhanced metafile</summary>
        public MemoryStream CreateEnhancedMetafileStream(Size outputSize, int outputDpi) {
            return CreateImageStream(outputSize, outputDpi, "InlineEnhMetafile");
        }

        /// <summary>Creates a GIF out of the chart and returns the stream for this GIF</summary>
        public MemoryStream CreateGifStream(Size outputSize, int outputDpi) {
            return CreateImageStream(outputSize, outputDpi, "InlineGIF");
        }

        /// <summary>Creates a PNG out of the chart and returns the stream for this PNG</summary>
        public MemoryStream CreatePngStream(Size outputSize, int outputDpi) {
            return CreateImageStream(outputSize, outputDpi, "InlinePNG");
        }

        /// <summary>
        /// converts the results of <see cref="ChartWrapper.GetXml"/> into a memory stream; user needs responsiblity
        /// to close this stream when done.
        /// </summary>
        public MemoryStream CreateXmlStream() {
            string xmlData = GetXml();
            var retVal = new MemoryStream();

            // UTF-8 bytes without a byte order mark. The position is reset to the start so readers
            // see the whole document.
            byte[] output = Encoding.UTF8.GetBytes(xmlData);
            retVal.Write(output, 0, output.Length);
            retVal.Seek(0, SeekOrigin.Begin);

            return retVal;
        }

        /// <summary>returns a string of the chart XML, which is different from the python checkpoint (the XML being python code)</summary>
        public string GetXml() {
            return this.ObjectAction<string>(string.Empty, ActionFlags.None, "GetXMLString", string.Empty);
        }

        public void CopyToClipboard(ChartClipboardFormat format) {
            // Any format not mapped below leaves the keyword null and throws.
            string chartFormat = null;
            switch (format) {
                case ChartClipboardFormat.Bitmap:
                    chartFormat = "ClipboardDIB";
                    break;
                case ChartClipboardFormat.Metafile:
                    chartFormat = "ClipboardMetafile";
                    break;
                case ChartClipboardFormat.EnhancedMetafile:
                    chartFormat = "ClipboardEnhMetafile";
                    break;
                case ChartClipboardFormat.Csv:
                    chartFormat = "ClipboardCSV";
                    break;
                case ChartClipboardFormat.ActiveChart:
                    chartFormat = "ClipboardObject";
                    break;
            }

            if (chartFormat == null) {
                throw new InvalidOperationException("Unsupported clipboard format: " + format);
            }

            // An empty string array is passed so ObjectAction takes its array branch.
            this.ObjectAction(string.Empty, ActionFlags.None, chartFormat, new String[0]);

        }

        #endregion

        #region ChartEvent Handlers, Raisers, and Methods Used to Raise Custom Events

        private void OnSeriesDrop(SeriesDropEventArgs e) {
            if (SeriesDrop != null) {
                SeriesDrop(this, e);
            }
        }

        private void OnUserMenu(UserMenuEventArgs e) {
            if (UserMenu != null) {
                UserMenu(this, e);
            }
        }

        private void OnReferenceLinePick(EventArgs e) {
            if (ReferenceLinePick != null) {
                ReferenceLinePick(this, e);
            }
        }

        private void OnReferenceLineDrop(ReferenceLineDropEventArgs e) {
            if (ReferenceLineDrop != null) {
                ReferenceLineDrop(this, e);
            }
        }

        private void OnAnnotationDrop(AnnotationDropEventArgs e) {
            if (AnnotationDrop != null) {
                AnnotationDrop(this, e);
            }
        }

        private void OnZoomStart(EventArgs e) {
            if (ZoomStart != null) {
                ZoomStart(this, e);
            }
        }
        private void OnAnnotationTextChanged(AnnotationTextChangedEventArgs e) {
            if (AnnotationTextChanged != null) {
                AnnotationTextChanged(this, e);
            }
        }
        private void OnTitleTextChanged(TitleTextChangedEventArgs e) {
            if (TitleTextChanged != null) {
                TitleTextChanged(this, e);
            }
        }

        private void OnPickPoint(PickPointEventArgs e) {
            if (PickPoint != null) {
                PickPoint(this, e);
            }
        }

        private void OnFormatterEvent(FormatterEventArgs e) {
            if (FormatterEvent != null) {
                FormatterEvent(this, e);
            }
        }

        private void OnTrend(TrendEventArgs e) {
            if (Trend != null) {
                Trend(this, e);
            }
        }

        private void OnPick(PickEventArgs e) {
            if (Pick != null) {
                Pick(this, e);
            }
        }

       

        private void OnCancelMode(CancelModeEventArgs e) {
            if (CancelMode != null) {
                CancelMode(this, e);
            }
        }

        private void OnActionEvent(EventArgs e) {
            if (ActionEvent != null) {
                ActionEvent(this, e);
            }
        }

        private void OnZoomUpdate(EventArgs e) {
            if (ZoomUpdate != null) {
                ZoomUpdate(this, e);
            }
        }

        private void OnSliderDrop(SliderDropEventArgs e) {
            if (SliderDrop != null) {
                SliderDrop(this, e);
            }
        }

        private void OnSliderPick(SliderPickEventArgs e) {
            if (SliderPick != null) {
                SliderPick(this, e);
            }
        }

        private void OnKeyUp(KeyUpEventArgs e) {
            if (KeyUp != null) {
                KeyUp(this, e);
            }
        }

        private void OnRButtonDown(RButtonDownEventArgs e) {
            if (RButtonDown != null) {
                RButtonDown(this, e);
            }
        }

        private void OnAxisChanged(AxisChangedEventArgs e) {
            if (AxisChanged != null)
            {
                AxisChanged(this, e);
            }
        }

        /// <summary>
        /// Gets the Plot and Series name (if available) from the event info.
        /// </summary>
        /// <param name="pickPath">The PickPath string from the event info.</param>
        /// <param name="plot">The plot name in the pick info.</param>
        /// <param name="series">The series name in the pick info (could be null if the click happens to not
        /// be on any series on the chart).</param>
        private void GetPlotAndSeriesNameFromEventInfo(string pickPath, out string plot, out string series) {
            // The pick path is split by the chart. Element 2 is the plot and element 3 the series,
            // and either stays empty when it is absent or the split returns null.
            Contract.Requires(pickPath != null);

            plot = string.Empty;
            series = string.Empty;
            string[] pathElements = ObjectAction<string[]>(string.Empty, ActionFlags.None, "PickPathToArray", pickPath);

            if (pathElements == null) {
                return;
            }

            if (pathElements.Length >= 3) {
                plot = pathElements[2];
            }

            if (pathElements.Length >= 4) {
                series = pathElements[3];
            }
        }

        /// <summary>
        /// Handles some FDSChart library event somewhere in the bowels of the StateFrame. 
        /// This handler passes down the handled event to the application running inside of the dashboard.
        /// </summary>
        private void OnChartEvent(object sender, WelleDorEventArgs args) {
            // Exceptions are not let back into the chart's event dispatch. They are handed to
            // CrashOnNewThread instead.
            try {
                HandleChartEvents(args.EventName, args.Data);
            } catch (Exception ex) {
                ex.CrashOnNewThread();
            }
        }


        /// <summary>
        /// Does the actual handling of chart events
        /// </summary>
        private void HandleChartEvents(string eventName, object rawData) {
            // Null event data is treated as an empty list. Every item must be a string, or the
            // Cast throws.
            if (rawData == null) {
                rawData = new Object[0];
            }

            var arr = new List<string>((rawData as object[]).Cast<string>());

            switch (eventName) {

                case "UserMenu":                    
                    var dataArr = arr.ToArray();
                    if (dataArr.Length < 3) {
                        throw new ArgumentException("Bad User Menu ChartEvent data");
                    }

                    int itemId;
                    if (!Int32.TryParse(dataArr[1], out itemId)) {
                        throw new ArgumentException("Bad User Menu chart event data; error parsing series ID");
                    }

                    string menuPlot;
                    string menuSeries;
                    GetPlotAndSeriesNameFromEventInfo(dataArr[2], out menuPlot, out menuSeries);
                    var menuCustomText = dataArr.ElementAtOrDefault(3) ?? string.Empty;

                   var args = new UserMenuEventArgs(menuPlot, menuSeries, itemId, menuCustomText, dataArr);

                    OnUserMenu(args);
                    break;

                // Applied and Opened share one handler, and Closed raises the same event. Only the
                // event name tells them apart.
                case "FormatterApply":
                case "FormatterOpened":
                    OnFormatterEvent(new FormatterEventArgs(eventName));
                    break;

                case "FormatterClosed":
                    OnFormatterEvent(new FormatterEventArgs(eventName));
                    break;

                case "RButtonDown":
                    string rButtonPlot, rButtonSeries;
                    GetPlotAndSeriesNameFromEventInfo(arr[2], out rButtonPlot, out rButtonSeries);
                    var rButtonArgs = new RButtonDownEventArgs(rButtonPlot, rButtonSeries);
                    OnRButtonDown(rButtonArgs);
                    break;

                case "SeriesDrop":
                    
                    if (arr.Count < 3) {
                        throw new ArgumentException("Bad SeriesDrop data");
                    }

                    string plotName = arr[0];
                    // The second item holds "source,dest" chart ids. A missing destination becomes
                    // an empty string.
                    var chartIds = (arr[1]).Split(new []{','});
                    string sourceSeriesChartID = chartIds.ElementAtOrDefault(0) ?? string.Empty;
                    string destSeriesChartID = chartIds.ElementAtOrDefault(1) ?? string.Empty;
                    string newSeriesId = string.Empty;

                    // New series id's are currently only supplied when a Heatmap series is dropped into the chart
                    if (arr.Count >= 4) {
                        newSeriesId = arr[3];
                    }

                    var dropArgs = new SeriesDropEventArgs(plotName, sourceSeriesChartID, destSeriesChartID, newSeriesId);
                    OnSeriesDrop(dropArgs);
                    break;

                case "ReferenceLinePick":
                    // Handlers of these argument-less events receive null as their EventArgs, not
                    // EventArgs.Empty.
                    OnReferenceLinePick(null);
                    break;

                case "ReferenceLineDrop":
                    if (arr.Count < 2) {
                        throw new ArgumentException("Bad Data from ReferenceLineDropEvent");
                    }
                    string newParent = arr[0];
                    string refLineChartId = arr[1];

                    var refLineDropArgs = new ReferenceLineDropEventArgs(newParent, refLineChartId);
                    OnReferenceLineDrop(refLineDropArgs);
                    break;

                case "AnnotationDrop":
                    if (arr.Count < 3) {
                        throw new ArgumentException("Bad Data from AnnotationDrop event");
                    }
                    string annotationParentChart = arr[0];
                    string annotationChartId = arr[1];
                    string annotationText = arr[2];
                    
                    var annotationDropArgs = new AnnotationDropEventArgs(annotationParentChart, annotationChartId, annotationText);
                    OnAnnotationDrop(annotationDropArgs);
                    break;

                case "AnnotationTextChanged":
                    if (arr.Count < 2) {
                        throw new ArgumentException("Bad Data from AnnotationTextChanged event");
                    }
                    string annotationParent = arr[0];
                    string newAnnotationText = arr[1];

                    var annotationTextChangedArgs = new AnnotationTextChangedEventArgs(annotationParent, newAnnotationText);
                    OnAnnotationTextChanged(annotationTextChangedArgs);
                    break;

                case "TitleTextChanged":
                    if (arr.Count < 4) {
                        throw new ArgumentException("Bad Data from TitleTextChanged event");
                    }
                    string titleParent = arr[0];
                    string titleText = arr[1];
                    string titleId = arr[2];

                    var titleTextChangedArgs = new TitleTextChangedEventArgs(titleParent, titleText, titleId);
                    OnTitleTextChanged(titleTextChangedArgs);
                    break;



                case "PickPoint":

                    if (arr.Count < 4) {
                        throw new ArgumentException("Chart Error - PickPoint failed to return enough points");
                    }

                    string plotID = arr[0];
                    // The fourth item holds the coordinates as "x y", parsed with the invariant
                    // culture, for example "1.5 2.25".
                    string[] coords = arr[3].Split(new[] {' '});
                    Double chartX, chartY;

                    if (!Double.TryParse(coords[0], NumberStyles.Any, CultureInfo.InvariantCulture, out chartX) ||
                        !Double.TryParse(coords[1], NumberStyles.Any, CultureInfo.InvariantCulture, out chartY)) {
                        throw new ArgumentException("Bad ChartEvent data", "Could not parse coordinates in PickPoint Event");
                    }

                    // The snapping JSON is the ninth item. If it cannot be parsed, the result is
                    // an empty object whose YAxis is null.
                    var snappedObject = SnappedSeriesObject.TryFromJson(arr.ElementAtOrDefault(8));
                    string yAxis = FdsChartUtilities.GetFDSChartYAxis(this, snappedObject.YAxis);

                    var pickPointEventArgs = new PickPointEventArgs(plotID, chartX, chartY, yAxis);
                    OnPickPoint(pickPointEventArgs);
                    break;

                case "Trend":

                    if (arr.Count < 4) {
                        throw new ArgumentException("Not enough data returned for a trendline type event");
                    }

                    string trendPlotID = arr[0];
                    string trendID = arr[3];
                    string trendSeries = string.Empty;

                    var trendLineSnappedObject = SnappedSeriesObject.TryFromJson(arr.ElementAtOrDefault(8));

                    // The series is filled in only when the trend line is snapped to one.
                    // Otherwise it stays empty.
                    if (trendLineSnappedObject.IsSnapped) {
                        trendSeries = trendLineSnappedObject.SnappedSeries;
                    }

                    string trendYAxis = FdsChartUtilities.GetFDSChartYAxis(this, trendLineSnappedObject.YAxis);
                    var trendEventArgs = new TrendEventArgs(trendPlotID, trendID, trendSeries, trendYAxis);
                    OnTrend(trendEventArgs);
                    break;

                case "Pick":

                    if (arr.Count < 4) {
                        throw new ArgumentException("Not enough data returned for a Pick type event");
                    }
                    
                    string pickPlot, pickSeries;
                    GetPlotAndSeriesNameFromEventInfo(arr[2], out pickPlot, out pickSeries);
                    var pickArgs = new PickEventArgs(arr, pickPlot, pickSeries);
                    OnPick(pickArgs);
                    break;

                case "CancelMode":
                    var cancelArgs = new CancelModeEventArgs(arr[0]);
                    OnCancelMode(cancelArgs);
                    break;

                case "ActionEvent":
                    OnActionEvent(null);
                    break;

                case "ZoomUpdate":
                    OnZoomUpdate(null);
                    break;
                case "ZoomStart":
                    OnZoomStart(null);
                    break;

                case "SliderDrop":
                    string plotName2 = arr[0];
                    string sliderNameWithPlot = arr[3];
                    OnSliderDrop(new SliderDropEventArgs(plotName2, sliderNameWithPlot));
                    break;

                case "SliderPick":
                    string pickedPlot = arr[0];
                    OnSliderPick(new SliderPickEventArgs(pickedPlot));
                    break;

                case "KeyUp":
                    if (arr.Count < 4) {
                        throw new ArgumentException("Not enough data returned for a key up type event");
                    }

                    // The key is taken from the fourth item of the event data.
                    var keyUpArgs = KeyUpEventArgs.FromChartString(arr[3]);

                    OnKeyUp(keyUpArgs);
                    break;

                case "AxisChanged":
                    if (arr.Count < 3)
                    {
                        throw new ArgumentException("Invalid AxisChanged event data");
                    }

                    var plotId = arr[0];
                    var animMode = arr[1];
                    var removeAxis = arr[2];

                    var eventArgs = new AxisChangedEventArgs(plotId, animMode, removeAxis);
                    OnAxisChanged(eventArgs);
                    break;
            }
        }


        #endregion


        [Serializable]
        [JsonObject(MemberSerialization.OptIn)]
        private class SnappedSeriesObject {
            [JsonProperty("snapped")] private List<string> RawSnappedList { get; set; }
            [JsonProperty("axis")] private string _yAxis { get; set; }

            public string YAxis {
                get { return _yAxis; }
            }

            /// <summary>
            /// Any deserialization failure, including null input, yields an empty object rather
            /// than an exception.
            /// </summary>
            public static SnappedSeriesObject TryFromJson(string json) {
                try {
                    return JsonConvert.DeserializeObject<SnappedSeriesObject>(json);
                }
                catch (Exception) {
                    return new SnappedSeriesObject();
                }
            }

            /// <summary>
            /// Snapped when either of the first two entries in the list is non-empty. A missing
            /// list means not snapped.
            /// </summary>
            public bool IsSnapped {
                get {
                    if (RawSnappedList == null) {
                        return false;
                    }
                    return !String.IsNullOrEmpty(RawSnappedList[0]) || !String.IsNullOrEmpty(RawSnappedList[1]);
                }
            }

            /// <summary>
            /// Index 0 wins unless it is empty, in which case index 1 is used. For callout lines,
            /// index 1 holds the full id the chart needs to find the data.
            /// </summary>
            public string SnappedSeries {
                get {
                    //FDB-69265 if we are snapping a callout line series, it appears that the FDSChart xml tag <snapped> comes in with the short callout
                    //line ID in index 0. The full callout line ID is at index 1.  we need the full callout line ID for FDSChart to find the data. index 1
                    //will be empty for regular series
                    return String.IsNullOrEmpty(RawSnappedList[0]) ? RawSnappedList[1]: RawSnappedList[0];
                }
            }

        }

        /// <summary>
        /// Destroys the chart. You cannot use the chart in any way after this method is called.
        /// </summary>
        public void Dispose() {
            // Disposing a second time does nothing. The chart itself is disposed only once.
            if (_isDisposed) {
                return;
            }

            _chart.Dispose();
            _isDisposed = true;
        }
    }

    #endregion
}
