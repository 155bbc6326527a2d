using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows;
using BelreVo.Interop.WelleDorUnicode;
using BelreVo.Platform.WelleDor;
using BelreVo.Platform.WelleDor.Interop;


namespace BelreVo.Platform.Application.ICS.General
{
    /// <summary>
    /// Contract over the native chart engine: objects are addressed by name, changed through
    /// attributes, child lists and actions, and exported as images or XML. Callers depend on the
    /// events below for user edits.
    /// </summary>
    public interface IChartWrapper
    {
        /// <summary>
        /// Raised after a series is dragged and dropped on the chart.
        /// </summary>
        event EventHandler<SeriesDropEventArgs>             SeriesDrop;
        event EventHandler<ReferenceLineDropEventArgs>      ReferenceLineDrop;
        event EventHandler<AnnotationDropEventArgs>         AnnotationDrop;
        event EventHandler<AnnotationTextChangedEventArgs>  AnnotationTextChanged;
        event EventHandler<TitleTextChangedEventArgs>       TitleTextChanged;
        /// <summary>
        /// Carries no payload, so a handler has to query the chart itself for which reference line
        /// was picked.
        /// </summary>
        event EventHandler                                  ReferenceLinePick;
        /// <summary>
        /// Drawing tools marked with AlvatecChartEventType.PickPoint are wired to this event.
        /// </summary>
        event EventHandler<PickPointEventArgs>              PickPoint;
        event EventHandler<FormatterEventArgs>              FormatterEvent;
        /// <summary>
        /// Drawing tools marked with AlvatecChartEventType.Trend are wired to this event.
        /// </summary>
        event EventHandler<TrendEventArgs>                  Trend;
        /// <summary>
        /// Drawing tools marked with AlvatecChartEventType.Pick are wired to this event.
        /// </summary>
        event EventHandler<PickEventArgs>                   Pick;
        event EventHandler<CancelModeEventArgs>             CancelMode;
        event EventHandler                                  ActionEvent;
        /// <summary>
        /// Carries no payload. ZoomType.ZoomTool relies on a bundle listener for this event name,
        /// so renaming it breaks that binding.
        /// </summary>
        event EventHandler                                  ZoomUpdate;
        event EventHandler<SliderDropEventArgs>             SliderDrop;
        event EventHandler<SliderPickEventArgs>             SliderPick;
        event EventHandler<KeyUpEventArgs>                  KeyUp;
        event EventHandler<RButtonDownEventArgs>            RButtonDown;
        event EventHandler<UserMenuEventArgs>               UserMenu;
        event EventHandler<AxisChangedEventArgs>            AxisChanged;
        event EventHandler                                  ZoomStart;
        

        /// <summary>
        /// This property is meant to help deal with concurrency issues that are difficult to deal with otherwise.
        /// In particular it can be used to temporarily override the chart refresh that may occur based on adding a drawing etc.
        /// </summary>
        bool BlockRefreshes { get; set; }

        /// <summary>
        /// Get the wrapped ALVATECChart object in case the interop layer hasn't been updated with a method that you need.
        /// Note that to work this call needs to be thread-safe. We access it from sections of code that don't have access to the out-of-proc server.
        /// </summary>
        /// <returns> the raw ALVATECChartUnicode object</returns>
        WelleDorUnicode                             GetUnderlyingChartObject();

        /// <summary>
        /// Returns the object that manages interaction with the "Add drawing" menu on the ALVATECChart control
        /// </summary>
        ALVATECChartMenuManager MenuManager { get; }

        /// <summary>
        /// Clears all drawings from the chart
        /// </summary>
        void                                        ClearAll();

        /// <summary>
        /// Refreshes the chart asynchronously on the ALVATECChart's rendering thread
        /// </summary>
        void                                        Refresh();

        /// <summary>
        /// Counterpart of the asynchronous Refresh, for callers that need the chart redrawn before
        /// they continue.
        /// </summary>
        void                                        ForceSynchronousRefresh();

        /// <summary>
        /// Add a set of child objects for use on the chart. Modifies the DrawStyle to include them
        /// </summary>
        /// <typeparam name="T">The type of item you're adding</typeparam>
        /// <param name="objectName">The object name as defined by the V6 API. In materializer2 we currently access this as the "TagName" or "ObjName" something like "SER group0_0"</param>
        /// <param name="objectType">The object's type as defined by the V6 APIs like TREND SERIES, but there are a bunch of undocumented ones</param>
        /// <param name="flags">these are the ADD_* flags used by the V6 API. I don't think that they're ever used by materializer2, but go look at MSDN for an explanation</param>
        /// <param name="objectLabel">The label to use for the object. A null value indicates notag or use the same value as objectName</param>
        /// <param name="data">The data used to type this object (i.e. this is the draw data for the drawings etc.) If this  null this object is just added without any explicit data.</param>
        void                                        AddObject<T>(string objectName,
                                                                 ObjectType objectType,
                                                                AddFlags flags,
                                                                 string objectLabel,
                                                                 IEnumerable<T> data);
        /// <summary>
        /// Overload for objects that carry no draw data. It matches the generic form called with no
        /// data.
        /// </summary>
        void                                        AddObject(string objectName,
                                                                 ObjectType objectType,
                                                                AddFlags flags,
                                                                 string objectLabel);

        /// <summary>
        /// remove an object from the chart
        /// </summary>
        /// <param name="objectName">The name of the object</param>
        /// <param name="flags">these are the DELETE_* flags used by the V6 API. I don't think that they're ever used by materializer2, but go look at MSDN for an explanation</param>
        void                                        DeleteObject(string objectName,
                                                                 DeleteFlags flags);

        /// <summary>
        /// Clears an object's content by name, unlike DeleteObject, which removes it.
        /// </summary>
        void                                        ClearObject(string objectName,
                                                                ClearFlags flags);

        /// <summary>
        /// Set a child drawStyle on the currently active style
        /// </summary>
        /// <param name="parentName">The name of the parent in the hierarchy, i.e. for changes to ticker data objects this is TickerData Obj name. </param>
        /// <param name="childName">The name of the child object</param>
        /// <param name="flags">typically CHILD_APPEND or CHILD_REPLACE </param>
        void                                        SetChild(string parentName,
                                                             string childName,
                                                             ChildFlags flags);

         /// <summary>
         /// Set children using a set of names
         /// </summary>
        void                                        SetChildren(string parentName,
                                                                   IEnumerable<string> childrenNames,
                                                                   ChildFlags flags);

        /// <summary>
        /// Get the current children names from the draw style and set them by passing HERE indiciating they should be refreshed and then actually setting them with SetChildren
        /// </summary>
        /// <param name="parentName">what's the name of the parent we're adjusting</param>
        /// <param name="childrenNamesFromDrawStyle">return the current children from the draw style</param>
        /// <param name="unknownChartObjects">any chart objects discovered when trying to re-set the entire child list</param>
        void                                        GetAndSetChildren(string parentName,
                                                                      IEnumerable<string> childrenNamesFromDrawStyle, 
                                                                      IEnumerable<string> unknownChartObjects);

        /// <summary>
        /// Remove a child drawStyle from another with the given name
        /// 
        /// </summary>
        /// <param name="parentName">The name of the object who's child will be unset</param>
        /// <param name="childName">The name of the child object to remove</param>
        /// <param name="flags">Typically CHILD_UNSET, but there are some other options</param>
        void                                        UnsetChild(string parentName,
                                                               string childName,
                                                               ChildFlags flags);

        /// <summary>
        /// Remove some children
        /// </summary>
        void                                        UnsetChildren(string parentName,
                                                                     IEnumerable<string> childrenNames,
                                                                     ChildFlags flags);

        /// <summary>
        /// Sets an attribute for an object
        /// </summary>
        /// <typeparam name="T">The type of object in this attribute</typeparam>
        /// <param name="objectName">The name of the object whose attribute we are setting</param>
        /// <param name="flags">This provides flags for the GET operation. See documentation for ALVATECChartUnicode.SetAttribute for details</param>
        /// <param name="attributeName">The name of the attribute being set</param>
        /// <param name="attributeValue">The value to set the attribute to</param>
         void                                       SetAttribute<T>(string objectName,
                                                                           SetFlags flags,
                                                                           string attributeName,
                                                                           T attributeValue);

        /// <summary>
        /// Set a group of attributes in one operation
        /// </summary>
        /// <param name="objectName">The name of the object whose attributes we are setting</param>
        /// <param name="flags">This provides flags for the GET operation. See documentation for ALVATECChartUnicode.SetAttribute for details</param>
        /// <param name="attributeNameValues">An even numbered array of name - value pairs</param>
       void                                        SetAttributes(string objectName,
                                                                    SetFlags flags,
                                                                    IEnumerable<string> attributeNameValues);

       /// <summary>
       /// Pair-based overload of SetAttributes, so callers avoid building the even-length flat
       /// name/value list. For example {"A","1","B","2"} becomes two pairs.
       /// </summary>
       void                                         SetAttributes(string objectName,
                                                                    SetFlags flags,
                                                                    IEnumerable<KeyValuePair<string, string>> attributeNameValues);


        /// <summary>
        /// clear out an attribute on the object
        /// </summary>
        /// <param name="objectName">The name of the object whose attribute you are trying to call</param>
        /// <param name="attributeName">The name of the attribute that you are resetting</param>
        void                                        ResetAttribute(string objectName,
                                                                   string attributeName);

        /// <summary>
        /// Reset a series of attributes in one operation (reset them to their today defaults as defined on the chart not the default default...)
        /// </summary>
        /// <param name="objectName">The name of the object whose attribute you need to reset</param>
        /// <param name="attributeNames"> The names of the attributes that you need to reset</param>
        void                                        ResetAttributes(string objectName,
                                                                   IEnumerable<string> attributeNames);

        /// <summary>
        /// Get an attribute from the charting server
        /// </summary>
        /// <param name="objectName">The name of the object from whom you wish to retrieve an attribute</param>
        /// <param name="flags">This provides flags for the GET operation. See documentation for ALVATECChartUnicode.GetAttribute for details</param>
        /// <param name="attributeName">The name of the attribute whose current value you are trying to read</param>
        /// <returns>A T that contains the result of the GET operation</returns>
        T                                           GetAttribute<T>(string objectName,
                                                                    GetFlags flags,
                                                                   string attributeName);
        
        /// <summary>
        /// Invoke an action on the charting server that has a response
        /// </summary>
        /// <typeparam name="T">The type of value in the response type</typeparam>
        /// <param name="objectName">The name of the object</param>
        /// <param name="flags">Normally this is 0, there are some flags to support bindable actions and others that you could go read about in the documentation for ALVATECChartUnicode.ObjectAction</param>
        /// <param name="objectAction">The name of the action you want to invoke on the object</param>
        /// <param name="arg">An optional argument for the action.</param>
        /// <returns>A T as a representation of a result object.</returns>
        T                                           ObjectAction<T>(string objectName,
                                                                    ActionFlags flags,
                                                                    string objectAction,
                                                                     object arg);

        /// <summary>
        /// Call Object action that doesn't have a response or for some reason you don't want one
        /// </summary>
        /// <param name="objectName">The name of the object</param>
        /// <param name="flags">Normally this is 0, there are some flags to support bindable actions and others that you could go read about in the documentation for ALVATECChartUnicode.ObjectAction</param>
        /// <param name="objectAction">The name of the action you want to invoke on the object</param>
        /// <param name="arg">An optional argument for the action. </param>
        void                                        ObjectAction(string objectName,
                                                                    ActionFlags flags,
                                                                    string objectAction,
                                                                    object arg);

        /// <summary>
        /// Set batch attributes for chart attributeed
        /// </summary>
        void                                        SetBatchAttributes(IEnumerable<ChartAttribute> attrs);


        /// <summary>
        /// Attempt to match DrawStyleIDs to a name. 
        /// </summary>
        /// <param name="drawStyleIds">A collection of drawstyleIds whose parent names you are trying to figure out</param>
        /// <param name="drawStyleNamesById">an IDictionary where the key is the drawStyleId and the value is the name of the object as defined welsewhere on the refernce manager</param>
        /// <returns>True if all of the drawStyleIds can be matched to a name </returns>
        bool                                        ResolveDrawStyleNames(IEnumerable<long> drawStyleIds,
                                                                            ref IDictionary<long, string> drawStyleNamesById);

        /// <summary>
        /// Single-id form of ResolveDrawStyleNames. The result comes back through the ref name and
        /// the return value.
        /// </summary>
        bool                                        ResolveDrawStyleName(long drawStyleId,
                                                                         ref string drawStyleName);

        /// <summary>
        /// Moves the given axis locations in place by a percentage. The caller's array is updated
        /// through the ref parameter.
        /// </summary>
        void AdjustDataPoints(string AxisName, ref double[] currentLocations, double percentShift);
        /// <summary>
        /// Applies colour threshold attributes to a single series, which is identified by its id.
        /// </summary>
        void SetColorThresholdAttributes(string seriesID, string threshold);

        /// <summary>
        /// Get the text that is currently set for the label at the corresponding location and position
        /// </summary>
        /// <param name="objName">The name of the portfolio object who owns the labels</param>
        /// <param name="location">(main title, subtitle, footnote, etc)</param>
        /// <param name="position">The position at that location (l/r/center) </param>
        /// <returns>The label text for the location + position. </returns>
        string                                      GetLabelAt(string objName,
                                                               LabelLocation location,
                                                               LabelPosition position);

        
        /// <summary>
        /// Set the text for a label
        /// </summary>
        /// <param name="objName">The name of the portfolio object who owns the labels</param>
        /// <param name="location">(main title, subtitle, footnote, etc)</param>
        /// <param name="position">The position at that location (l/r/center) </param>
        /// <param name="labelText">The new label text for the location + position </param>
        void                                        SetLabelAt(string objName,
                                                               LabelLocation location,
                                                               LabelPosition position,
                                                               string labelText);

        /// <summary>
        /// Set the visibility for a label
        /// </summary>
        /// <param name="objName">The name of the portfolio object who owns the labels</param>
        /// <param name="location">(main title, subtitle, footnote, etc)</param>
        /// <param name="visible">whether the label should be visible</param>
        void                                        SetLabelLocationVisible(string objName,
                                                               LabelLocation location,
                                                               bool visible);

        /// <summary>
        /// Returns the visibility for a label
        /// </summary>
        /// <param name="objName">The name of the portfolio object who owns the labels</param>
        /// <param name="location">(main title, subtitle, footnote, etc)</param>
        /// <returns>returns whether the label should be visible</returns>
        bool                                GetLabelLocationVisible(string objName,
                                                                   LabelLocation location);

        /// <summary>
        /// Sets properties to the Chart
        /// </summary>
        /// <param name="propsToSet"> collection of ChartProperty</param>
        void SetPropertiesToChart(IEnumerable<ChartAttribute> propsToSet);

        /// <summary>
        /// Removes properties to the Chart
        /// </summary>
        /// <param name="propsToRemove">collection of ChartProperty</param>
        void RemovePropertiesFromChart(IEnumerable<ChartAttribute> propsToRemove);


        /// <summary>
        /// Get a checkpoint result containing the current state of the chart.
        /// </summary>
        ICheckpointResult BeginGetCheckpoint();

        /// <summary>
        /// Call this method when the async version of GetCheckpoint has completed. It unblocks the graphics thread so that it can continue running.
        /// </summary>
        void EndGetCheckpoint(ICheckpointResult checkpointResult);

        /// <summary>
        /// Set the appMenu to a menu that is already loaded
        /// </summary>
        void                                        SetAppMenu(int menuID);
        /// <summary>
        /// Set the app menu as XML
        /// </summary>
        void                                        SetAppMenu(string xml);

        /// <summary>
        /// Render the chart as a bitmap
        /// </summary>
        /// <param name="outputSize">Size we are ouputting as in WPF native units</param>
        /// <param name="outputDpi">DPI value for output</param>
        /// <returns>A filled MemoryStream</returns>
        MemoryStream                                CreateBitmapStream(Size outputSize,
                                                                      int outputDpi);

        /// <summary>
        /// Render the chart as a GIF
        /// </summary>
        /// <param name="outputSize">Size we are rendering as in WPF native units</param>
        /// <param name="outputDpi">Dots per inch for output</param>
        /// <returns>A filled MemoryStream</returns>
        MemoryStream                                CreateGifStream(Size outputSize,
                                                                       int outputDpi);

        /// <summary>
        /// Render the chart as a PDF
        /// </summary>
        /// <param name="outputSize">Size we are ouputting as in WPF native units</param>
        /// <param name="outputDpi">DPI value for output</param>
        /// <returns>A filled MemoryStream</returns>
        MemoryStream                                CreatePdfStream(Size outputSize,
                                                                     int outputDpi);

        /// <summary>
        /// Render the chart as an emf file
        /// </summary>
        /// <param name="outputSize">Size we are ouputting as in WPF native units</param>
        /// <param name="outputDpi">DPI value for output</param>
        /// <returns>A filled MemoryStream</returns>
        MemoryStream                                CreateMetafileStream(Size outputSize,
                                                                          int outputDpi);

        /// <summary>
        /// Render the chart as a Png
        /// </summary>
        /// <param name="outputSize">Size we are ouputting as in WPF native units</param>
        /// <param name="outputDpi">DPI value for output</param>
        /// <returns>A filled MemoryStream</returns>
        MemoryStream                                CreatePngStream(Size outputSize,
                                                                     int outputDpi);

        /// <summary>
        /// Takes no size or DPI because it returns the chart's content as XML rather than a
        /// rendered image.
        /// </summary>
        MemoryStream                                CreateXmlStream();

        /// <summary>
        /// Render the chart to a bitmap
        /// </summary>
        void                                        RenderToBitmap(SafeHBitmap bitmap);

        /// <summary>
        /// Get the infomation for all sliders
        /// </summary>
        /// <returns>An KeyValuePairs of slider names to values.</returns>
        IEnumerable<KeyValuePair<string, double>>   GetSliderInfo();

        /// <summary>
        /// Set the slider positions based on a collection of key value pairs, where the # represents the position of the slider on the axis from 0-1 where position is sensitive to the orientation of the axis.
        /// For example, on X axis 0 -> Start of X Axis and 1 -> End of X Axis
        /// and for a left to right oritned Y axis, 0 -> Bottom, 1 -> Top
        /// </summary>
        void                                        SetSliderInfo(IEnumerable<KeyValuePair<string, double>> sliderInfo);

        /// <summary>
        /// Move a slider to a particular position
        /// </summary>
        /// <param name="sliderName">The name of the slider</param>
        /// <param name="position">The position of the slider where 0.0 represents the end of the X axis and 1 represents the end of the Y or where 0.0 represents the beggining (bottom) of the Y axis and the end of the Y (top) axis</param>
        void                                        MoveSlider(string sliderName, double position);
        /// <summary>
        /// Sets the end-of-line quick label mode for the named series.
        /// </summary>
        void SetQuickLabel(string seriesName, SeriesEndOfLineLabelsMode type);
        /// <summary>
        /// Copies the chart to the clipboard in the requested format.
        /// </summary>
        void  CopyToClipboard(ChartClipboardFormat format);
    }
}
