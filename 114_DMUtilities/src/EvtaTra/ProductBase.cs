/*
 * Concrete DisposableBase subclass whose instantiate hook and dispose step both do nothing.
 */
namespace EvtaTra
{
    public class ProductBase : DisposableBase
    {
        public virtual void OnInstantiate() { }
        protected override void OnDispose() { }

    }
}
