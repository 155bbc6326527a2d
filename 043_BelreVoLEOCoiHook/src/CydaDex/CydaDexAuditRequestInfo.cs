/*
 * Holds six strings describing one audit request and exposes them only as a string dictionary;
 * fields are set once by a constructor and never change afterward.
 */
using System.Collections.Generic;

namespace BelreVo.LEO.CoiHook.CydaDex
{
    public class CydaDexAuditRequestInfo
    {
        private readonly string _identifer;
        private readonly string _companyName;
        private readonly string _category;
        private readonly string _scaling;
        private readonly string _datalinkId;
        private readonly string _formulaCellContents;

        /// <summary>
        /// Builds a new dictionary on each call with the same six fixed keys, so callers get six
        /// entries every time; a null field becomes a null value rather than a missing key.
        /// </summary>
        public Dictionary<string, string> SerializeToDictionary()
        {
            return new Dictionary<string, string>()
            {
                {"identifier", _identifer},
                {"companyName", _companyName},
                {"category", _category},
                {"scaling", _scaling },
                {"datalinkId", _datalinkId },
                {"formulaCellContents", _formulaCellContents },
            };
        }

        /// <summary>
        /// Every field starts empty except scaling, which defaults to "1000000", and datalinkId,
        /// which defaults to "0".
        /// </summary>
        public CydaDexAuditRequestInfo()
        {
            _identifer = "";
            _companyName = "";
            _category = "";
            _scaling = "1000000";
            _datalinkId = "0";
            _formulaCellContents = "";
        }

        /// <summary>
        /// Stores each argument exactly as passed, without checking for null or empty text.
        /// </summary>
        public CydaDexAuditRequestInfo(string identifier, string companyName, string category, string scaling,
            string datalinkId, string formulaCellContents)
        {
            this._identifer = identifier;
            this._companyName = companyName;
            this._category = category;
            this._scaling = scaling;
            this._datalinkId = datalinkId;
            this._formulaCellContents = formulaCellContents;
        }
    }
}
