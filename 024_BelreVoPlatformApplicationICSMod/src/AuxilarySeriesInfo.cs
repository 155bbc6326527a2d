/*
 * Describes extra series information that is stored as JSON, using only fields marked for
 * serialisation. The base type records a type tag. The valuation line variant adds parent series
 * and plot numbers and a per-share denominator. Deserialize reads the JSON once as the base type
 * to get the tag, then reads it again as ValuationLineInfo when the tag says so.
 */
using System;
using Newtonsoft.Json;


namespace BelreVo.Platform.Application.ICS.Model
{
    [Serializable, JsonObject(MemberSerialization.OptIn)]
    public class AuxilarySeriesInfo
    {
        /// <summary>
        /// Used by Json.NET for the base type; the tag defaults to Base until the JSON supplies a
        /// value.
        /// </summary>
        [JsonConstructor()]
        private AuxilarySeriesInfo()
        {
            _auxilaryType = AuxilaryInfoType.Base;
        }

        protected AuxilarySeriesInfo(AuxilaryInfoType auxilaryType)
        {
            _auxilaryType = auxilaryType;
        }

        /// <summary>
        /// A shared instance tagged Base, standing for "no auxiliary info".
        /// </summary>
        public static AuxilarySeriesInfo Empty = new AuxilarySeriesInfo(AuxilaryInfoType.Base);

        /// <summary>
        /// Serialised under "AuxilaryType". Deserialize reads this tag to choose which type to
        /// build.
        /// </summary>
        [JsonProperty("AuxilaryType")]
        private readonly AuxilaryInfoType _auxilaryType;

        public AuxilaryInfoType AuxilaryType
        {
            get { return _auxilaryType; }
        }
    }

    [Serializable, JsonObject(MemberSerialization.OptIn)]
    public class ValuationLineInfo : AuxilarySeriesInfo
    {
        [JsonPropertyAttribute("ParentSeriesNumber")]
        private readonly int _parentSeriesNum;
        [JsonPropertyAttribute("ParentPlotNumber")]
        private readonly int _parentPlotNum;
        [JsonPropertyAttribute("DenominatorInfo")]
        private readonly ValuationLineSeries.PerShareDenominatorInfo _denominatorInfo;

        public int ParentSeriesNumber
        {
            get { return _parentSeriesNum; }
        }

        public int ParentPlotNumber
        {
            get { return _parentPlotNum; }
        }

        public ValuationLineSeries.PerShareDenominatorInfo DenominatorInfo
        {
            get { return _denominatorInfo; }
        }

        public ValuationLineInfo(int parentSeriesNumber, int parentPlotNumber, ValuationLineSeries.PerShareDenominatorInfo denominatorInfo)
            : base(AuxilaryInfoType.ValuationLine)
        {
            _parentPlotNum = parentPlotNumber;
            _parentSeriesNum = parentSeriesNumber;
            _denominatorInfo = denominatorInfo;
        }

        /// <summary>
        /// Used by Json.NET for the derived type. The tag starts as ValuationLine, and the parent
        /// numbers and denominator come from the JSON.
        /// </summary>
        [JsonConstructor()]
        private ValuationLineInfo()
            : base(AuxilaryInfoType.ValuationLine)
        {
        }
    }

    public class AuxilarySeriesInfoJsonConverter
    {
        public static string Serialize(AuxilarySeriesInfo auxInfo)
        {
            // Null is rejected up front with ArgumentNullException rather than being serialised.
            if (auxInfo == null)
            {
                throw new ArgumentNullException("auxInfo");
            }

            return JsonConvert.SerializeObject(auxInfo);
        }

        public static AuxilarySeriesInfo Deserialize(string json)
        {
            // The first pass builds only the base type, which carries just the tag. A
            // ValuationLine tag triggers a second full parse of the same text so the derived
            // fields are filled. Any other tag returns the base object unchanged.
            var baseAuxInfo = JsonConvert.DeserializeObject<AuxilarySeriesInfo>(json);
            if (baseAuxInfo.AuxilaryType == AuxilaryInfoType.ValuationLine)
            {
                var valuationInfo = JsonConvert.DeserializeObject<ValuationLineInfo>(json);
                return valuationInfo;
            }
            else
            {
                return baseAuxInfo;
            }
        }
    }
}
