// Stands in for Office (Outlook): the recipients of an item, and the classes behind them. The stand-in has no
// address book: a recipient resolves when its name is an SMTP address.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Outlook
{
    /// <summary>
    /// Recipients are kept in a plain list and resolve by the form of their name alone, with no
    /// lookup.
    /// </summary>
    [ComImport, Guid("E1C6A853-0D47-4B92-B3F8-6A2D9E0C7F15")]
    public interface Recipient
    {
        string Name { get; }
        string Address { get; }

        /// <summary>An OlMeetingRecipientType for a meeting's recipient.</summary>
        int Type { get; set; }

        bool Resolved { get; }
        bool Resolve();
        AddressEntry AddressEntry { get; }
        PropertyAccessor PropertyAccessor { get; }
        NameSpace Session { get; }
    }

    [ComImport, Guid("5D0F9B27-A6E3-4C18-8F42-B1C7E3A09D64")]
    public interface Recipients : IEnumerable
    {
        int Count { get; }

        [IndexerName("_Default")]
        Recipient this[object Index] { get; }

        Recipient Add(string Name);
    }

    public class RecipientClass : Recipient
    {
        internal RecipientClass(NameSpace session, string name)
        {
            Session = session;
            Name = name;
            Type = (int)OlMeetingRecipientType.olRequired;
        }

        public string Name { get; }
        public string Address => Resolved ? Name : "";
        public int Type { get; set; }
        public bool Resolved { get; private set; }

        public bool Resolve()
        {
            Resolved = Name.IndexOf('@') > 0;
            return Resolved;
        }

        public AddressEntry AddressEntry => Resolved ? new AddressEntryClass(Name) : null;
        public PropertyAccessor PropertyAccessor { get; } = new PropertyAccessorClass();
        public NameSpace Session { get; }
    }

    public class RecipientsClass : Recipients
    {
        private readonly NameSpace _session;
        internal readonly List<RecipientClass> List = new List<RecipientClass>();

        internal RecipientsClass(NameSpace session)
        {
            _session = session;
        }

        public int Count => List.Count;

        /// <summary>
        /// This stub accepts only a one-based int, whereas Outlook's Recipients also finds a
        /// recipient by name.
        /// </summary>
        [IndexerName("_Default")]
        public Recipient this[object Index] => Index is int i && i >= 1 && i <= List.Count ? List[i - 1] : throw new COMException("No recipient " + Index + ".");

        public Recipient Add(string Name)
        {
            var recipient = new RecipientClass(_session, Name);
            List.Add(recipient);
            return recipient;
        }

        public IEnumerator GetEnumerator() => List.ToArray().GetEnumerator();
    }

    /// <summary>An SMTP address, the only kind of entry the stand-in knows.</summary>
    public class AddressEntryClass : AddressEntry
    {
        internal AddressEntryClass(string address)
        {
            Address = address;
        }

        public string Name => Address;
        public string Address { get; }
        public string Type => "SMTP";
        public OlAddressEntryUserType AddressEntryUserType => OlAddressEntryUserType.olSmtpAddressEntry;
        public dynamic Members => null;
        public dynamic GetExchangeUser() => null;
    }
}
