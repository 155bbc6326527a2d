using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Interop.EvdaRex;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.FdfApiWrapper
{
    /// <summary>
    /// Field information of the real-time feed: field ids are the FIDS names, and the names and
    /// types of the fields come from the feed's field map in the given location.
    /// </summary>
    public class FidsInfoServiceWrapper
    {
        private static readonly Dictionary<string, FIDS> FidsByName =
            Enum.GetNames(typeof(FIDS)).ToDictionary(name => name, name => (FIDS)Enum.Parse(typeof(FIDS), name));

        private readonly string _fidMapLocation;
        private FDF _fdf;

        public FidsInfoServiceWrapper(string fidMapLocation)
        {
            _fidMapLocation = fidMapLocation ?? string.Empty;
        }

        /// <summary>
        /// The feed and its field map are loaded on the first question about a field.
        /// </summary>
        private FDF Fdf
        {
            get
            {
                if (_fdf == null)
                {
                    var fdf = Feed.Create();
                    fdf.load_field_map(_fidMapLocation);
                    _fdf = fdf;
                }
                return _fdf;
            }
        }

        public static bool TryGetFid(string fieldName, out FIDS fid)
        {
            fid = FIDS.RESERVED;
            return fieldName != null && FidsByName.TryGetValue(fieldName, out fid);
        }

        public FieldType GetFieldType(FIDS fid)
        {
            return Fdf.get_field_type((int)fid);
        }

        public string GetFieldName(FIDS fid)
        {
            return Fdf.get_field_name((int)fid);
        }
    }
}
