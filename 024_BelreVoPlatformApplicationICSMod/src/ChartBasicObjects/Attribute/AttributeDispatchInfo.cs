/*
 * Pairs a per-attribute ban test with a dispatch action for targets of type T, and defines the two
 * argument objects those delegates receive. AttributeDispatcher keeps these pairs in a name-keyed,
 * case-insensitive lookup. It calls the action with the target and the raw name and value strings,
 * or calls the ban test with the target alone.
 */
using System;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Attribute
{
    /// <summary>
    /// WARNING! Creation of this object must be done on initialization of the view.
    /// Intended primarily as a configuration object for use with <see cref="AttributeDispatcher{T}"/>
    /// </summary>
    public class AttributeDispatchInfo<T>
    {
        /// <summary>
        /// The dispatcher calls this directly for any registered name, so it must be set. The
        /// action, by contrast, may be null, and the dispatcher then skips it.
        /// </summary>
        public readonly Func<BanFromAttrManagerFuncArgs, bool> IsBannedFromAttributesManager;
        public readonly Action<DispatchFuncArgs> AttributeDispatchAction;

        /// <summary>
        /// A fixed ban flag is wrapped in a lambda that ignores its argument, so both constructors
        /// store the same delegate shape.
        /// </summary>
        public AttributeDispatchInfo(bool isBannedFromAttributesManager, Action<DispatchFuncArgs> dispatchAction)
            : this((BanFromAttrManagerFuncArgs ignore) => isBannedFromAttributesManager, dispatchAction)
        { }

        public AttributeDispatchInfo(Func<BanFromAttrManagerFuncArgs, bool> isBannedFromAttributeManagerFunc, Action<DispatchFuncArgs> dispatchAction)
        {
            IsBannedFromAttributesManager = isBannedFromAttributeManagerFunc;
            AttributeDispatchAction = dispatchAction;
        }

        public class BanFromAttrManagerFuncArgs
        {
            private readonly T _target;

            public T Target
            {
                get { return _target; }
            }

            public BanFromAttrManagerFuncArgs(T target)
            {
                Contract.Requires(!ReferenceEquals(target, null));

                _target = target;
            }
        }

        /// <summary>
        /// AttributeName holds the name exactly as the caller passed it. Because lookup ignores
        /// case, it can differ in case from the registered key.
        /// </summary>
        public class DispatchFuncArgs
        {
            private readonly T _target;

            private readonly string _attributeName;

            private readonly string _attributeValue;

            public T Target
            {
                get { return _target; }
            }

            public string AttributeName
            {
                get { return _attributeName; }
            }

            public string AttributeValue
            {
                get { return _attributeValue; }
            }

            /// <summary>
            /// All three arguments must be non-null. An empty name or value string is still
            /// accepted.
            /// </summary>
            public DispatchFuncArgs(T target, string attributeName, string attributeValue)
            {
                Contract.Requires(!ReferenceEquals(target, null));
                Contract.Requires(attributeName != null);
                Contract.Requires(attributeValue != null);

                _target = target;
                _attributeName = attributeName;
                _attributeValue = attributeValue;
            }
        }

    }
}
