using System;
using System.Text;

namespace BelreVo.Utilities.Office.Outlook
{
    /// <summary>
    /// Basic Outlook Entity
    /// </summary>
    /// <remarks>
    /// Derived from the AddressEntry COM object of Microsoft Outlook, it stores only pertinent properties which
    /// are more saveable. Entities are typically Outlook Active contacts. However, they can be direct email addresses.
    /// </remarks>
    public class OutlookEntity : IComparable<OutlookEntity>
    {
        /// <summary>
        /// All three values are fixed at construction; null or empty is allowed for any of them.
        /// </summary>
        private readonly string _name;
        private readonly string _addressLDAP;
        private readonly string _addressSMTP;

        /// <summary>
        /// Get the name of this entity
        /// </summary>
        /// <remarks>
        /// If this entity is an active contact, this name will be the same as in the addressbook.
        /// </remarks>
        public string Name
        {
            get { return _name; }
        }

        /// <summary>
        /// LDAP Address of this entity
        /// </summary>
        /// <remarks>
        /// If the entity is an active contact, this is the LDAP Address. OL server specific.
        /// </remarks>
        public string AddressLDAP
        {
            get { return _addressLDAP; }
        }

        /// <summary>
        /// SMTP Address of this entity
        /// </summary>
        /// <remarks>
        /// For active contacts, this is the SMTP address associated with them.
        /// For email addresses, this contains the email address specified.
        /// </remarks>
        public string AddressSMTP
        {
            get { return _addressSMTP; }
        }

        /// <summary>
        /// Outlook Entity constructionn
        /// </summary>
        /// <param name="name">Name associated with the entity</param>
        /// <param name="addressLDAP">LDAP address associated with the entity</param>
        /// <param name="addressSMTP">SMTP address associated with the entity</param>
        public OutlookEntity(string name, string addressLDAP, string addressSMTP)
        {
            _name = name;
            _addressLDAP = addressLDAP;
            _addressSMTP = addressSMTP;
        }

        // quick and simple, only emphasizing debugging opportunities
        public override string ToString()
        {
            var sb = new StringBuilder();

            sb.Append("[");

            if (!String.IsNullOrEmpty(_name))
                sb.Append(_name);

            sb.Append("|");

            if (!String.IsNullOrEmpty(_addressSMTP))
                sb.Append(_addressSMTP);

            sb.Append("|");

            if (!String.IsNullOrEmpty(_addressLDAP))
                sb.Append(_addressLDAP);

            sb.Append("]");

            return sb.ToString();
        }

        /// <summary>
        /// Compares this OutlookEntity class to another
        /// </summary>
        public int CompareTo(OutlookEntity other)
        {
            if (other == null)
                return 1;

            // An address counts only when it is non-empty, so null and empty behave the same in
            // ordering.
            bool checkLdap = !String.IsNullOrEmpty(_addressLDAP);
            bool checkLdapOther = !String.IsNullOrEmpty(other._addressLDAP);

            bool checkSmtp = !String.IsNullOrEmpty(_addressSMTP);
            bool checkSmtpOther = !String.IsNullOrEmpty(other._addressSMTP);

            bool doSmtp = checkSmtp && checkSmtpOther;
            bool doLdap = checkLdap && checkLdapOther;

            int x = 0;
            // Neither address kind is present on both sides: order by which addresses exist, SMTP
            // weighted 2 and LDAP 1. Example: this has only SMTP, other only LDAP, giving -1 + 2 =
            // 1.
            if (!doSmtp && !doLdap)
            {
                if (!checkLdap && checkLdapOther)
                    --x;
                else if (checkLdap)
                    ++x;

                if (!checkSmtp && checkSmtpOther)
                    x -= 2;
                else if (checkSmtp)
                    x += 2;
            }
            else
            {
                // LDAP decides first when both sides have it; SMTP is used only when LDAP is
                // missing on a side or the LDAP values are equal. Comparisons ignore case under
                // the invariant culture.
                if (doLdap)
                    x = String.Compare(_addressLDAP, other._addressLDAP, true, System.Globalization.CultureInfo.InvariantCulture);
                if (doSmtp && x == 0)
                    x = String.Compare(_addressSMTP, other._addressSMTP, true, System.Globalization.CultureInfo.InvariantCulture);
            }

            return x;
        }
    }
}
