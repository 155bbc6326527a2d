/*
 * Holds per-call timeout and long-running overrides, keyed by primary or secondary order.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;

namespace BelreVo.TaskPane.FuelService
{
    public class ServiceInvokeOverrides
    {
        public enum ServiceOrder
        {
            Primary,
            Secondary
        }

        /// <summary>
        /// -2, not -1, marks an unset timeout, because DataDirectService treats an override of -1
        /// as a request for the default timeout.
        /// </summary>
        public static readonly int NonSetTimeout = -2;
        public static readonly int NonSetLongRunningDeadline = -1;
        
        private Dictionary<ServiceOrder, Overrides> _overrides = new Dictionary<ServiceOrder, Overrides>();

        public void AddOverrides(ServiceOrder serviceOrder, Overrides overrides)
        {
            // Replaces any earlier overrides stored for the same order.
            _overrides[serviceOrder] = overrides;
        }

        public Overrides Override(ServiceOrder serviceOrder)
        {
            // An unknown order gets a fresh, unset Overrides on each call, so changing the
            // returned object does not touch this one.
            return _overrides.ContainsKey(serviceOrder) ? _overrides[serviceOrder] : new Overrides();
        }

        public class Overrides : ICloneable
        {
            public Overrides()
            {
                Timeout = NonSetTimeout;
                LongRunningDeadline = NonSetLongRunningDeadline;
            }

            public int Timeout { get; set; }
            public int LongRunningDeadline { get; set; }

            public object Clone()
            {
                // Copies both values into a new instance, so the copy can change without affecting
                // the original.
                return new Overrides() { Timeout = Timeout, LongRunningDeadline = LongRunningDeadline };
            }
        }
    }
}
