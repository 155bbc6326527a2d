using System;
using System.Collections.Generic;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series;
using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions;
using BelreVo.Platform.Application.ICS.Model.Services;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using System.Diagnostics.Contracts;
using BelreVo.Interop.WelleDor;

namespace BelreVo.Platform.Application.ICS.Model
{
    /// <summary>
    /// Represents the textbox's Label Data Source, this series is hidden from tool
    /// </summary>
    public class TextBoxSeries : DrawingSeries, ITextChanged
    {
        /// <summary>
        /// When adding new ICS_Data objects, make sure you update the member function GetDefaultPrimaryDataSource
        /// </summary>
        private readonly IDictionary<string, ICS_Data> _lineDrawStyleRoleToDataMap = new Dictionary<string, ICS_Data>();
        /// <summary>
        /// Casting -1 gives a draw style that is not a named member of the enum; the series is
        /// internal and is not drawn as a line.
        /// </summary>
        private static readonly IcsDrawStyle InternalDrawStyle = new IcsDrawStyle(LineDrawStyleCategory.Instance, (DrawStyle)(-1));

        /// <summary>
        /// Textboxes
        /// </summary>
        /// <see cref="TextBoxSeries.SingleToolName" />
        /// <see cref="PluralToolName"/>
        public TextBoxSeries(ICS_State state, SinglePointTickerBasedDrawingData drawingData)
            : base(state,
                   drawingData, DataGroupTransitionScaffolding.CreateEmptyDataGroupDoNotUse(),
                   string.Empty,
                   drawingData.Name,
                   null,
                   string.Empty,
                   InternalDrawStyle,
                   null
                   )
        {
            this.InitSeries();
        }


        /// <summary>
        /// Textboxes
        /// </summary>
        public override string SingleToolName
        {
            get
            {
                const string result = "Text Box";
                Contract.Ensures(result != null);
                return result;
            }
        }
        /// <summary>
        /// TextBoxes
        /// </summary>
        public override string PluralToolName
        {
            get
            {
                const string result = "Text Boxes";
                Contract.Ensures(result != null);
                return result;
            }
        }

        /// <summary>
        /// Moved the textbox to the specified date and value.
        /// </summary>
        /// <param name="dateTime">Utc date time to send the text box to.</param>
        /// <param name="value">Value to send the text box to.</param>
        public void Moved(DateTime dateTime, double value)
        {
            // The date must be UTC because it is stored as the textbox anchor as it is.
            Contract.Requires(dateTime.Kind == DateTimeKind.Utc);
            var tbData = this.GetTextBoxData();
            tbData.UtcDateTime = dateTime;
            tbData.Value = value;

            // move the anchor point
            var dataSource = GetDefaultPrimaryDataSource();
            var dataPoints = new List<DataPoint>
                                    {
                                       new DataPoint(ResultData.Create(tbData.UtcDateTime), ResultData.Create(tbData.Value))
                                    };
            dataSource.ReplaceAllDataPoints(dataPoints);

            // update the text label data sources
            var textSource = GetLabelDataSource();
            if (textSource == null)
            {
                return;
            }
            UpdateLabelDataModel(tbData, textSource);
        }

        /// <summary>
        /// Updates textbox data object from new text
        /// </summary>
        /// <param name="newText">new text</param>
        public void TextChanged(string newText)
        {
            var oldData = this.GetTextBoxData();
            oldData.Text = newText;
            
        }

        /// <summary>
        /// Required by interface. No action.
        /// </summary>
        /// <param name="updateChildren">Ignore.</param>
        /// <param name="fqlRequests">Ignore.</param>
        public override void RequestUpdate(bool updateChildren, DataRequestGroup fqlRequests)
        {
          //No action
        }

        public override void ProcessUpdate(bool updateChildren, DataRequestGroup fqlRequests)
        {
            //No action
        }

        public override bool IsTickerBasedTool()
        {
            return true;
        }

        public override SeriesDrawingToolType SeriesBasedToolType()
        {
            return SeriesDrawingToolType.NotSeries;
        }

        /// <summary>
        /// Returns null when the drawing data is some other type; the callers in this class other
        /// than InitSeries do not check for that.
        /// </summary>
        public TextBoxData GetTextBoxData()
        {
            return this.DrawingData as TextBoxData;
        }

        protected override string GenerateTooltipText()
        {
            string result = string.Empty;
            Contract.Ensures(result != null);
            return result;
        }

        public override ICS_Data GetDefaultPrimaryDataSource()
        {
            // The indexer throws KeyNotFoundException if InitSeries never registered the value
            // data.
            return _lineDrawStyleRoleToDataMap[LineDrawStyleCategory.Instance.ValueDrawStyleRole];
        }

        /// <summary>
        /// The text data source
        /// </summary>
        /// <returns>a label date source object, some of the existing data may be null</returns>
        private ICS_Data GetLabelDataSource()
        {
            ICS_Data result;
            _lineDrawStyleRoleToDataMap.TryGetValue(LineDrawStyleCategory.Instance.LabelRole, out result);
            return result;
        }

        protected override IDictionary<string, ICS_Data> GetDrawStyleRoleMap()
        {
            // Callers get a copy, so they cannot change the role map itself.
            return new Dictionary<string, ICS_Data>(_lineDrawStyleRoleToDataMap);
        }

        /// <summary>
        /// Initializes the series based upon the Text Box Data
        /// </summary>
        private void InitSeries()
        {
            // The auto colour index is set even when the drawing data is not a textbox.
            this.SetSeriesAutoColorIndex(0);
            var tbData = this.GetTextBoxData();
            if (tbData == null)
            {
                return;
            }
            var attrs = new List<string>
            {
                "InLegend=False",
                "IsAnnotation=True",
                "AnnotationMode=1",
                "AnnotationSeriesValueArrow=False",
                "SeriesValueArrow=False",
                // The text boxes auto size themselves, and won't match up with any width or height we give them
                // so we give it a default value to try to keep them close to expected size
                "SeriesValueSizingMode=1",
                "SeriesValueHeightHint=38",
                "SeriesValueWidthHint=170",
                "SysPickable=False",
                "AdjustAxes=False"
            };
            // The attributes are applied and then the list is cleared and applied again, so the
            // tooltip update in between sees the annotation settings.
            ObjectAttributes.SetUserAttributes(attrs);
            UpdateTooltip();
            attrs.Clear();
            ObjectAttributes.SetUserAttributes(attrs);


            DateTime dateTime = tbData.UtcDateTime;
            Dictionary<string, string> freqAttrs = new Dictionary<string, string>();
            freqAttrs.Add(DrawingSeries.FdsChartDefaultFrequencyAttribute.Key, DrawingSeries.FdsChartDefaultFrequencyAttribute.Value);
            // Frequency and fill overrides are the same dictionary here, so changing one changes
            // the other.
            var freqAndFillOverrides = freqAttrs; // use the same dictionary for both parameters since they are same in this case
            // The label's display name points at this series, e.g. "LABEL(TextBox3)".
            string annotationText = string.Format("LABEL({0})", this.Name);

            //Generate a hidden label series from scratch to store the text.
            ISeriesLibrary library = _state.ServiceProvider.GetServiceOrThrow<ISeriesLibrary>();
            SeriesBehavior sb = library.CreateDateValueSeries(LabelPropertyName, "Annotation text", String.Empty, String.Empty, false, false,
                    General.DataType.String, tbData.GetDateDataType(), freqAttrs, freqAndFillOverrides);
            FdsChartDataNameInfo idName = ICS_Data.GenerateAlvatecChartDataNames(this.Name, sb.PrimaryDataSourceReference.DataSource.Definition);
            idName = idName.With(null, annotationText);

            ICS_Data icsLabelData = ICS_Factories.CreateDataObject(_state, sb.PrimaryDataSourceReference.DataSource, idName, this.XAxis, false);

            List<DataPoint> labelDataPoints = new List<DataPoint>
                                    {
                                        new DataPoint(dateTime,tbData.Text)
                                    };
            icsLabelData.ReplaceAllDataPoints(labelDataPoints);

            // The label must sit in child slot 0 and the value in slot 2; these indexes go with
            // the role map entries added next.
            SetChildForDrawingToolsOnlyBecauseThisIsATerribleHack(0, icsLabelData);
            // Add throws on a duplicate role, so InitSeries must run only once for each instance.
            _lineDrawStyleRoleToDataMap.Add(LineDrawStyleCategory.Instance.LabelRole, icsLabelData);

            // generate hidden data series from scratch to store the value
            SeriesBehavior sb2 = library.CreateDateValueSeries("Value", "Value", String.Empty, String.Empty, false, false,
                General.DataType.Float, tbData.GetDateDataType(), freqAttrs, freqAndFillOverrides);

            ICS_Data icsDateValueData = ICS_Factories.CreateDataObject(_state, sb2.PrimaryDataSourceReference.DataSource, Name, this.XAxis, false);

            List<DataPoint> valueDataPoints = new List<DataPoint>()
                                    {
                                        new DataPoint(dateTime,tbData.Value)
                                    };
            icsDateValueData.ReplaceAllDataPoints(valueDataPoints);

            SetChildForDrawingToolsOnlyBecauseThisIsATerribleHack(2, icsDateValueData);
            _lineDrawStyleRoleToDataMap.Add(LineDrawStyleCategory.Instance.ValueDrawStyleRole, icsDateValueData);
        }

        public override void ApplyConfigurationOptionsAttributesToFdsChart(IEnumerable<ConfigurationOption> configurationOptions)
        {
            Contract.Requires(configurationOptions != null);
            this.UpdateCustomAttributes();
            base.ApplyConfigurationOptionsAttributesToFdsChart(configurationOptions);
        }

        protected override void ApplyConfigurationOptionsDataToFdsChart()
        {
            var textSource = GetLabelDataSource();
            if (textSource == null)
            {
                return;
            }
            UpdateLabelDataModel(this.GetTextBoxData(), textSource);
        }

        private static void UpdateLabelDataModel(TextBoxData textBoxData, ICS_Data labelData)
        {
            List<DataPoint> newData = new List<DataPoint>()
                                    {
                                       new DataPoint(ResultData.Create(textBoxData.UtcDateTime), ResultData.Create(textBoxData.Text))
                                    };
            labelData.ReplaceAllDataPoints(newData);
        }
    }
}
