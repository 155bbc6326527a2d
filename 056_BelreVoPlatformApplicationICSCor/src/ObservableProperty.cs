/*
 * Holds a settable observable value whose getter and setter go through the base's GetValue and
 * SetValue, so a change is filtered by the equality function and then raised as events. During
 * initialization it reports its current value as a dependent object when that value is an
 * ObservableObject.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;


namespace BelreVo.Platform.Application.ICS.Core
{
    public class ObservableProperty<T> : ObservablePropertyBase<T>
    {
        private bool _InitialValueNeedsInit;


        public T Value 
        {
            get { return GetValue(); }
            set { SetValue(value); }
        }


        protected internal ObservableProperty(string name, ObservableObject owner, T initialValue, Func<T, T, bool> equalityComparer)
            : base(name, owner, initialValue, equalityComparer)
        {
            _InitialValueNeedsInit = initialValue != null && initialValue is ObservableObject;
        }


        internal override Task<IEnumerable<ObservableObject>> InitializeCoreAsync()
        {
            // Yields zero or one object: the current value if it is an ObservableObject, otherwise
            // an empty sequence.
            var o = Value as ObservableObject;
            if (o == null)
            {
                return Tasks.FromResult(Enumerable.Empty<ObservableObject>());
            }
            return Tasks.FromResult(new[] { o }.AsEnumerable());
        }
    }
}
