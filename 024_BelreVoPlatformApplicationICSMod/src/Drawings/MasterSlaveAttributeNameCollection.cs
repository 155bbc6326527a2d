using System.Collections;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Core.Collections;

namespace BelreVo.Platform.Application.ICS.Model.Drawings
{
    /// <summary>
    /// Represents a group of fdschart attribute names.
    /// One attribute name serves as the master attribute name,
    /// the other attribute names serve as the slave attribute names.
    /// </summary>
    public class MasterSlaveAttributeNameCollection : IEnumerable<string>
    {
        private readonly string _masterAttributeName;
        private readonly List<string> _slaveAttributeNames;

        /// <summary>
        /// Gets master attribute name
        /// </summary>
        public string MasterAttributeName
        {
            get { return _masterAttributeName; }
        }

        /// <summary>
        /// Gets slave attribute name collection
        /// </summary>
        public IEnumerable<string> SlaveAttributeNames
        {
            get { return _slaveAttributeNames; }
        }

        /// <summary>
        /// Constructor
        /// </summary>
        public MasterSlaveAttributeNameCollection(string masterAttributeName, IEnumerable<string> slaveAttributeNames)
        {
            // Only null is rejected. An empty slave list is allowed and gives a collection holding
            // just the master name.
            if (masterAttributeName == null) throw new System.ArgumentNullException();
            if (slaveAttributeNames == null) throw new System.ArgumentNullException();
            _masterAttributeName = masterAttributeName;
            // The slave names are copied, so later changes to the caller's sequence are not seen
            // here.
            _slaveAttributeNames = slaveAttributeNames.ToList();
        }

        /// <summary>
        /// Returns an enumerator over the master attribute name followed by the slave attribute names
        /// </summary>
        public IEnumerator<string> GetEnumerator()
        {
            // The master name is always enumerated first. Union removes duplicates, so a slave
            // equal to the master, or a repeated slave, appears only once.
            return SingletonEnumerable.Create(MasterAttributeName)
                .Union(SlaveAttributeNames).GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }
}
