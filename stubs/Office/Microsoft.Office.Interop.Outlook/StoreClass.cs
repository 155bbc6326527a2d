// Stands in for Office (Outlook): the class behind the stand-in's one store, a local mailbox that is not on
// Exchange, and the profile's accounts, of which there are none.
using System.Collections;

namespace Microsoft.Office.Interop.Outlook
{
    public class StoreClass : Store
    {
        public string StoreID => NameSpaceClass.StoreId;
        public string DisplayName => "Outlook";
        public OlExchangeStoreType ExchangeStoreType => OlExchangeStoreType.olNotExchange;
        public PropertyAccessor PropertyAccessor { get; } = new PropertyAccessorClass();
    }

    public class AccountsClass : Accounts
    {
        public int Count => 0;

        public dynamic this[object Index] => throw new System.Runtime.InteropServices.COMException("No account " + Index + ".");

        public IEnumerator GetEnumerator() => new object[0].GetEnumerator();
    }
}
