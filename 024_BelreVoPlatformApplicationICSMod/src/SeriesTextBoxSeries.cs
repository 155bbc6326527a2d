namespace BelreVo.Platform.Application.ICS.Model
{
  using System;
  using System.Collections.Generic;
  using System.Diagnostics.Contracts;
  using System.Linq;
  using System.Text;
  using ChartBasicObjects.Data;
  using Core;
  using Extensions.DateTimeExtensions;
  using BelreVo.Interop.WelleDorUnicode;
  using General;
  using ICS_Data_Fetcher;
  using Utilities;
  using DrawStyle = BelreVo.Interop.WelleDor.DrawStyle;

  /// <summary>
  /// Text annotation drawn at one point of a parent series; it owns three chart data children named
  /// Name_1 (text), Name_2 (x) and Name_3 (y).
  /// </summary>
  public class SeriesTextBoxSeries : SeriesDrawingSeries, ITextChanged
  {
    private static readonly IcsDrawStyle InternalDrawStyle = new IcsDrawStyle(
      LineDrawStyleCategory.Instance, DrawStyle.FC_DRAW_NONE);

    private static readonly log4net.ILog Log = log4net.LogManager.GetLogger(typeof(SeriesTextBoxSeries));

    public SeriesTextBoxSeries(
      ICS_State state, SeriesTextBoxDrawingData drawingData, ICS_Series parentSeries)
      : base(state, drawingData, parentSeries, InternalDrawStyle)
    {
      // Auto color index 0 is set here; this series is not a data series and takes its color from
      // the series value settings.
      SetSeriesAutoColorIndex(0);

      var userAttributes = new List<string>
        {
          "InLegend=False",
          "IsAnnotation=True",
          "AnnotationSeriesValue=True",
          "AnnotationMode=1",
          "SeriesValueSizingMode=1",
          "SeriesValueHeightHint=38",
          "SeriesValueWidthHint=170",
          "SeriesValueAutoPosition=True",
          "SysPickable=False"
        };

      ObjectAttributes.SetUserAttributes(userAttributes);
    }

    public SeriesTextBoxSeries(
      ICS_State state,
      IDataGroup dataGroup,
      string seriesId,
      string seriesName,
      IList<string> daAttrs, 
      string label,
      SeriesTextBoxDrawingData drawingData,
      Axis.IXAxis xAxis)
      : base(state, drawingData, dataGroup, seriesId, seriesName, daAttrs, label, InternalDrawStyle, xAxis)
    {
    }

    public override string SingleToolName
    {
      get
      {
        Contract.Ensures(Contract.Result<string>() != null);
        return "Series Text Box";
      }
    }

    public override string PluralToolName
    {
      get
      {
        Contract.Ensures(Contract.Result<string>() != null);
        return "Series Text Boxes";
      }
    }

    public override void RequestUpdate(
      bool updateChildren, DataRequestGroup fqlRequests)
    {
      //Functionality not needed for SeriesTextBoxSeries, since it is not a data series.
    }

    public override void ProcessUpdate(
      bool updateChildren, DataRequestGroup fqlRequests)
    {
      //Functionality not needed for SeriesTextBoxSeries, since it is not a data series.
    }

    public override bool IsTickerBasedTool()
    {
      return true;
    }

    public override bool IsPlotBasedTool()
    {
      return false;
    }

    protected override string GenerateTooltipText()
    {
      Contract.Ensures(Contract.Result<string>() != null);
      return string.Empty;
    }

    public void TextChanged(string newText)
    {
      this.GetTextBoxData().Text = newText;
    }

    public override SeriesDrawingToolType SeriesBasedToolType()
    {
      return SeriesDrawingToolType.MultiSeriesTool;
    }

    public SeriesTextBoxDrawingData GetTextBoxData()
    {
      return (SeriesTextBoxDrawingData)this.DrawingData;
    }

    /// <summary>
    /// Creates the text, x and y child objects at the parent's data point matching the text box
    /// date, then links them into an annotation. Order matters: the children must exist before
    /// InitializeAnnotation refers to them by name.
    /// </summary>
    protected override void SeriesBasedPostAdd()
    {
      var textBoxData = GetTextBoxData();
      var parentData = this.ParentSeries.GetDefaultPrimaryDataSource();

      if (parentData == null)
      {
        // Should never happen, since this data series is only created if the Parent Series
        // has at least one valid data point.
        Log.Error("Invalid parent series Data Objects!");
        throw new InvalidOperationException("Invalid parent series Data Objects!");
      }

      var parentDateData = parentData.GetXDataPoints().Select(NaConvert.Convert<DateTime>).ToList();

      var dataType = parentData.GetXDataType();

      // First, get the index of the utcPointDateTime date data in the parent series date data.
      // This will be the data point we attach to.
      int index = -1;

      if ((dataType == DataType.Date) || (dataType == DataType.DateTime))
      {
        var point = textBoxData.UtcPointDateTime;
        index = parentDateData.IndexOf(point);
      }
      else
      {
        index = parentDateData.IndexOf(textBoxData.UtcPointDateTime);
      }

      // If the date is not in the parent's x data, nothing is added to the chart and no exception
      // is raised.
      if (index == (-1))
      {
        // This should never happen, since we checked the text box date was valid
        // in order to enable the tool button.
        Log.Info("Can't find the X data point in the date data!");
        return;
      }

      // The y value is taken from the parent's scaled data at the same index as the matching date.
      double newPointValue = NaConvert.Convert<double>(parentData.GetScaledDataPoints().ElementAt(index).Y.Value);

      // text data
      var textDataChildName = GetTextDataChildName();

      _state.GetChart().AddObject(
          textDataChildName,
          ObjectType.FC_DATA,
          AddFlags.ADD_NO_FLAGS,
          "Text",
          new List<string>
            {
              textBoxData.Text
            });

      // x data
      double newPointX = textBoxData.Point;
      // In intraday mode the x position is recomputed from the UTC date in the host time zone
      // instead of using the stored point.
      if (IsIntradayMode)
      {
        var dateTime = textBoxData.UtcPointDateTime;
        var timeZone = (_state.ServiceProvider.GetServiceOrThrow<Services.IHostSettingsService>()).TimeZone;
        newPointX = dateTime.ToAlvatecChartJulianDecimal(timeZone);
      }

      var xData = new List<object>();
      xData.Add(newPointX);

      var xDataChildName = Name + "_2";
      _state.GetChart().AddObject(
          xDataChildName,
          ObjectType.FC_DATA,
          dataType.GetAttribute<FdsChartAddFlagAttribute>().Flag,
          parentData.X.Name,
          xData);

      // y data
      var newYData = new List<object>();
      newYData.Add(newPointValue);

      var yDataChildName = Name + "_3";
      _state.GetChart().AddObject(
          yDataChildName,
          ObjectType.FC_DATA,
          AddFlags.ADD_NO_FLAGS,
          parentData.Y.Name,
          newYData);

      _state.GetChart().ObjectAction(
          string.Empty, ActionFlags.ACTION_NO_FLAGS, "InitializeAnnotation",
          new List<string>
            {
              ParentSeries.Name, //text data series name, EX. "AAPL (MEX)_1"
              Name, //plot data series name, EX. "FA(price(
              textDataChildName, //TextData Child, EX. "AAPL (MEX)_1_1"
              xDataChildName, // X data child, EX. "AAPL (MEX)_1_2"
              yDataChildName, // Y data child
            });
      // All three children get the default drawing frequency attribute.
      _state.GetChart().SetAttribute(
          textDataChildName, SetFlags.SET_NO_FLAGS,
          DrawingSeries.FdsChartDefaultFrequencyAttribute.Key,
          DrawingSeries.FdsChartDefaultFrequencyAttribute.Value);
      _state.GetChart().SetAttribute(
          xDataChildName, SetFlags.SET_NO_FLAGS,
          DrawingSeries.FdsChartDefaultFrequencyAttribute.Key,
          DrawingSeries.FdsChartDefaultFrequencyAttribute.Value);
      _state.GetChart().SetAttribute(
          yDataChildName, SetFlags.SET_NO_FLAGS,
          DrawingSeries.FdsChartDefaultFrequencyAttribute.Key,
          DrawingSeries.FdsChartDefaultFrequencyAttribute.Value);

      // Set the arrow color to be the same as the series value color.
      var seriesValueColor = _state.GetChart().GetAttribute<int>(Name, GetFlags.GET_NO_FLAGS, "SeriesValueFGColor");
      _state.GetChart().SetAttribute(
          Name, SetFlags.SET_NO_FLAGS, "SeriesValueArrowFGColor", seriesValueColor);
    }

    /// <summary>
    /// Refreshes the annotation after the parent's data changes by removing this series and adding
    /// it again.
    /// </summary>
    public void UpdateTextSeriesFdsChartDataFromParentSeries()
    {
      // Remove the object and add it again
      RemoveMyselfFromChart();

      AddMyselfToChart();
    }

    public void RemoveMyselfFromChart()
    {
      // The child link to the parent is removed before the object is deleted.
      _state.GetChart().UnsetChild(ParentSeries.Name, Name, ChildFlags.CHILD_NO_FLAGS);
      _state.GetChart().DeleteObject(Name, DeleteFlags.DELETE_NO_FLAGS);
    }

    internal override General.SeriesMenuInfo GetMenuInfo()
    {
      var defaultInfo = base.GetMenuInfo();

      defaultInfo.SupportsYAxis = false;

      return defaultInfo;
    }

    public override void ApplyConfigurationOptionsAttributesToFdsChart(
      IEnumerable<Drawings.ConfigurationOptions.ConfigurationOption> configurationOptions)
    {
      Contract.Requires(configurationOptions != null);

      UpdateCustomAttributes();

      base.ApplyConfigurationOptionsAttributesToFdsChart(
        configurationOptions);
    }

    protected override void ApplyConfigurationOptionsDataToFdsChart()
    {
      string textDataChildName = GetTextDataChildName();

      // Replaces only the last value of the text child, so text edits show without rebuilding the
      // annotation.
      _state.GetChart().ObjectAction(
        textDataChildName, ActionFlags.ACTION_NO_FLAGS, FdsChartConstants.ReplaceLastObjectAction, 
        GetTextBoxData().Text);
    }

    private string GetTextDataChildName()
    {
      return (Name + "_1");
    }
  }
}
