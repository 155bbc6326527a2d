using System;
using System.Diagnostics.Contracts;
using BelreVo.Interop.EvdaRex;

namespace BelreVo.Platform.Application.ICS.Model.MockRealTime
{
    /// <summary>
    /// Field information.
    /// </summary>
    class FieldInfo
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        public FieldInfo(string name, int id, int type, int encoding)
        {
            // Only the name is checked; id, type and encoding are kept without range checks.
            Contract.Requires(name != null);

            _name = name;
            _id = id;
            _type = type;
            _encoding = encoding;
        }

        /// <summary>
        /// Normalized field name.
        /// </summary>
        public string Name
        {
            get { return _name; }
        }

        /// <summary>
        /// Field type from the IDMS.
        /// </summary>
        public FieldType Type
        {
            // The raw integer is cast without validation, so a value with no matching FieldType
            // member comes back as that raw number.
            get { return (FieldType) _type; }
        }

        // Private members
        private readonly string _name;
        private readonly int _id;
        private readonly int _type;
        private readonly int _encoding;
    }
}
