/*
 * Identifies an action by product and product-local id. ToString joins the two with a dot, so
 * ("A", "Save") gives "A.Save", and a default instance gives ".".
 */
using System.Diagnostics.CodeAnalysis;

namespace DMUtilities.Models
{
    public struct ActionId
    {
        [SuppressMessage("Microsoft.Usage", "CA2214:DoNotCallOverridableMethodsInConstructors")]
        public ActionId(string product, string localActionId)
        {
            Product = product;
            LocalActionId = localActionId;
        }

        public string Product { get; }

        public string LocalActionId { get; }

        public override string ToString()
        {
            return Product + "." + LocalActionId;
        }
    }
}
