/*
 * Holds the settings for one comparison of a charted series: currency, frequency, draw style,
 * axis, end-of-line labels, colour, extra attributes, annotations and drawings. It can also reset
 * those settings to a default state. The constructor must create the three collections before it
 * calls SetDefaultProperties, because that method clears them. HasData reports whether an instance
 * holds anything worth saving, and the typed Equals compares two instances.
 * ComparisonSeriesTemplatizerHelper reads these properties when it saves comps into a template and
 * writes them when it restores comps from one.
 */
using System.Collections.Generic;
using System.Linq;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.SeriesColorSettings;
using System;

namespace BelreVo.Platform.Application.ICS.Model
{
    public class CompInfo : IEquatable<CompInfo>
    {
        public CompInfo()
        {
            SeriesAttributes = new Dictionary<string, string>();
            AnnotationInfoList = new List<SelectedAnnotation>();
            SeriesDrawingDataList = new List<SeriesDrawingData>();
            // This call has to come after the three allocations above, because
            // SetDefaultProperties calls Clear on each collection.
            SetDefaultProperties();
        }

        /// <summary>
        /// The copy gets new collection containers holding the same elements, so adding or removing
        /// entries on the clone leaves orig's collections untouched. The constructor's defaults run
        /// first, and the initializer then overwrites every property it names. CompSeries and
        /// ColorSetting are assigned rather than copied, so both instances share those objects.
        /// </summary>
        public static CompInfo DeepClone(CompInfo orig)
        {
            return new CompInfo
            {
                CompSeries = orig.CompSeries,
                HasDefaultSettings = orig.HasDefaultSettings,
                CurrencyCode = orig.CurrencyCode,
                Frequency = orig.Frequency,
                DrawStyle = orig.DrawStyle,
                AxisType = orig.AxisType,
                EndOfLineLabels = orig.EndOfLineLabels,
                SeriesAttributes = new Dictionary<string, string>(orig.SeriesAttributes),
                AnnotationInfoList = new List<SelectedAnnotation>(orig.AnnotationInfoList),
                SeriesDrawingDataList = new List<SeriesDrawingData>(orig.SeriesDrawingDataList),
                ColorSetting = orig.ColorSetting
            };
        }

        /// <summary>
        /// Resets in place. The collections are cleared rather than replaced, so anyone holding one
        /// of them sees the reset. CompSeries is not changed here.
        /// </summary>
        public void SetDefaultProperties()
        {
            HasDefaultSettings = true; // used to determine if comp has default props
            CurrencyCode = CurrencyInfo.Default; // default to NAC
            Frequency = null; // default set to empty, series with no frequency set to default frequency
            DrawStyle = null; // default set to empty, chart will reference series' draw style
            AxisType = AxisType.AXIS_AUTO; // default to auto-defined axis
            SeriesAttributes.Clear();
            AnnotationInfoList.Clear();
            SeriesDrawingDataList.Clear();
            EndOfLineLabels = EndOfLineLabelsType.LatestValue;
            // Each reset creates a new colour setting, so defaulted instances do not share one.
            ColorSetting = new SolidColorSetting(true);
        }

        #region Properties to set in Settings Popup

        public ICS_CompSeries CompSeries { get; set; } // used to read non-intial values

        public bool HasDefaultSettings { get; set; }

        public CurrencyInfo CurrencyCode { get; set; }

        public FrequencySetting Frequency { get; set; }

        public string DrawStyle { get; set; }

        public AxisType AxisType { get; set; }

        public EndOfLineLabelsType EndOfLineLabels { get; set;}

        public Dictionary<string, string> SeriesAttributes { get; set; }

        // *********** New Props to be set in IcsCommand each time Comp for this series is plotted ***********
        public List<SelectedAnnotation> AnnotationInfoList { get; private set; }

        public List<SeriesDrawingData> SeriesDrawingDataList { get; private set; }

        public ISeriesColorSetting ColorSetting { get; set; }

        #endregion

        /// <summary>
        /// Returns true when the settings were changed from their defaults or when any annotation
        /// or drawing exists. Series attributes alone do not make this true. The templatizer skips
        /// comps for which this returns false.
        /// </summary>
        public bool HasData()
        {
            return HasDefaultSettings == false
                   || AnnotationInfoList.Any()
                   || SeriesDrawingDataList.Any();
        }

        public override bool Equals(object obj)
        {
            //Check for null
            if (obj == null) 
            {
                return false;
            }
            //Check for same reference
            if (ReferenceEquals(this, obj)) 
            {
                return true;
            }
            //Check for same type
            if (GetType() != obj.GetType()) 
            {
                return false;
            }
            return Equals(obj as CompInfo);
        }

        public override int GetHashCode()
        {
            return base.GetHashCode();
        }

        /// <summary>
        /// Checks, in order, series attributes, annotations, drawing data and then the scalar
        /// settings, and returns false at the first mismatch.
        /// </summary>
        public bool Equals(CompInfo other)
        {
            if (ReferenceEquals(other, null))
            {
                return false;
            }

            // Selected attributes check
            foreach (KeyValuePair<string, string> attributeDefault in SeriesAttributes) 
            {
                string attributeValue;
                if (!other.SeriesAttributes.TryGetValue(attributeDefault.Key, out attributeValue) || attributeValue != attributeDefault.Value) 
                { 
                    // Check if value exists or the value is equal. 
                    return false;
                }
            }

            // Selected annotations check
            if (AnnotationInfoList.Count != other.AnnotationInfoList.Count)
            {
                return false;
            }
            // Lists are compared position by position, so the same annotations in a different
            // order are not equal.
            for (int i = 0; i < AnnotationInfoList.Count; ++i)
            {
                if (!AnnotationInfoList[i].Equals(other.AnnotationInfoList[i]))
                {
                    return false;
                }
            }

            // Series Drawing Data check
            if (SeriesDrawingDataList.Count != other.SeriesDrawingDataList.Count)
            {
                return false;
            }
            for (int i = 0; i < SeriesDrawingDataList.Count; ++i)
            {
                if (!SeriesDrawingDataList[i].IsEqualTo(other.SeriesDrawingDataList[i]))
                {
                    return false;
                }
            }
            
            // Intial properties check
            if (HasDefaultSettings == other.HasDefaultSettings
                && CurrencyCode == other.CurrencyCode
                && Frequency == other.Frequency
                && DrawStyle == other.DrawStyle
                && AxisType == other.AxisType
                && ColorSetting.Equals(other.ColorSetting))
            {
                return true;
            }
            return false;
        }
    }
}
