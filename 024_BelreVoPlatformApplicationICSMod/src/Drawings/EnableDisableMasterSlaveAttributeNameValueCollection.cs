/*
 * Groups one master enable/disable attribute with its slaves and enumerates them as a single
 * sequence, master first. Both parts are required non-null at construction and kept as given.
 * Because the slave sequence is not materialized, it is read again on every enumeration and later
 * changes to it show up.
 */
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.Collections;

namespace BelreVo.Platform.Application.ICS.Model.Drawings
{
    public class EnableDisableMasterSlaveAttributeNameValueCollection : IEnumerable<EnableDisableAttributeNameValue>
    {
        private readonly EnableDisableAttributeNameValue _masterEnableDisableAttributeNameValue;
        private readonly IEnumerable<EnableDisableAttributeNameValue> _slaveEnableDisableAttributeNameValues;

        public EnableDisableAttributeNameValue MasterEnableDisableAttributeNameValue
        {
            get
            {
                return _masterEnableDisableAttributeNameValue;
            }
        }

        public IEnumerable<EnableDisableAttributeNameValue> SlaveEnableDisableAttributeNameValues
        {
            get
            {
                return _slaveEnableDisableAttributeNameValues;
            }
        }

        public EnableDisableMasterSlaveAttributeNameValueCollection(EnableDisableAttributeNameValue masterEnableDisableAttributeNameValue, IEnumerable<EnableDisableAttributeNameValue> slaveEnableDisableAttributeNameValues)
        {
            Contract.Requires(masterEnableDisableAttributeNameValue != null);
            Contract.Requires(slaveEnableDisableAttributeNameValues != null);
            _masterEnableDisableAttributeNameValue = masterEnableDisableAttributeNameValue;
            _slaveEnableDisableAttributeNameValues = slaveEnableDisableAttributeNameValues;
        }

        public IEnumerator<EnableDisableAttributeNameValue> GetEnumerator()
        {
            Contract.Ensures(Contract.Result<IEnumerator<EnableDisableAttributeNameValue>>() != null);
            // Union yields the master, then each slave not equal to one already yielded under the
            // type's default equality. A slave equal to the master, or a repeated slave, therefore
            // appears only once.
            var enumerator = SingletonEnumerable.Create(MasterEnableDisableAttributeNameValue).Union(SlaveEnableDisableAttributeNameValues).GetEnumerator();
            return enumerator;
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            Contract.Ensures(Contract.Result<IEnumerator>() != null);
            // The non-generic enumerator delegates to the generic one, so both give the same order
            // and de-duplication.
            var enumerator = GetEnumerator();
            return enumerator;
        }
    }
}
