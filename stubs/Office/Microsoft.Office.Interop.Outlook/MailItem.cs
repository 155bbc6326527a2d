// Stands in for Office (Outlook): a mail item, and the class behind it. Sent mail goes to Sent Items:
// there is no mail server behind the stand-in.
using System;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Outlook
{
    /// <summary>
    /// Each mail sits on a shared ItemState that starts it in Drafts and holds its folder, saving,
    /// events and inspector. Send moves the mail straight to Sent Items, with nothing in between.
    /// </summary>
    [ComImport, Guid("993B50DB-46F7-4AE3-99E9-FFF8AAA243A0")]
    public interface _MailItem
    {
        OlObjectClass Class { get; }

        /// <summary>Empty until the item is saved.</summary>
        string EntryID { get; }

        string Subject { get; set; }
        string Body { get; set; }
        string HTMLBody { get; set; }
        OlBodyFormat BodyFormat { get; set; }
        string To { get; set; }
        dynamic Parent { get; }
        NameSpace Session { get; }
        Inspector GetInspector { get; }
        void Save();
        void Send();
        void Display([Optional] object Modal);
        void Close(OlInspectorClose SaveMode);
        void Delete();
        Attachments Attachments { get; }
        DateTime ReceivedTime { get; }

        /// <summary>When the mail was sent; for one not sent, the far date Outlook uses (4501-01-01).</summary>
        DateTime SentOn { get; }

        /// <summary>True once the mail was sent.</summary>
        bool Sent { get; }

        PropertyAccessor PropertyAccessor { get; }
        UserProperties UserProperties { get; }
    }

    [ComImport, Guid("61C196A1-E432-48DF-A457-5CDD7C2B2C54")]
    public interface MailItem : _MailItem, ItemEvents_10_Event
    {
    }

    public class MailItemClass : MailItem, IItem
    {
        internal MailItemClass(NameSpaceClass session)
        {
            State = new ItemState(this, session, OlDefaultFolders.olFolderDrafts);
            ReceivedTime = DateTime.Now;
        }

        public void Delete() => State.Delete();
        public Attachments Attachments => State.Attachments;
        public DateTime ReceivedTime { get; }
        public DateTime SentOn { get; private set; } = new DateTime(4501, 1, 1);
        public bool Sent => SentOn.Year < 4501;
        public PropertyAccessor PropertyAccessor => State.PropertyAccessor;
        public UserProperties UserProperties => State.UserProperties;

        event ItemEvents_10_BeforeDeleteEventHandler ItemEvents_10_Event.BeforeDelete { add => State.Events.BeforeDelete += value; remove => State.Events.BeforeDelete -= value; }
        event ItemEvents_10_WriteEventHandler ItemEvents_10_Event.Write { add => State.Events.Write += value; remove => State.Events.Write -= value; }
        event ItemEvents_10_SendEventHandler ItemEvents_10_Event.Send { add => State.Events.Send += value; remove => State.Events.Send -= value; }
        event ItemEvents_10_CloseEventHandler ItemEvents_10_Event.Close { add => State.Events.Close += value; remove => State.Events.Close -= value; }

        ItemState IItem.State => State;
        internal ItemState State { get; }

        public OlObjectClass Class => OlObjectClass.olMail;
        public string EntryID => State.EntryID;
        public string Subject { get; set; } = "";
        public string Body { get; set; } = "";
        public string HTMLBody { get; set; } = "";
        public OlBodyFormat BodyFormat { get; set; } = OlBodyFormat.olFormatHTML;
        public string To { get; set; } = "";
        public dynamic Parent => State.Folder;
        public NameSpace Session => State.Session;
        public Inspector GetInspector => State.GetInspector;
        public void Save() => State.Save();

        /// <summary>Sends the mail: it needs a recipient, and it closes its inspector and lands in Sent Items.</summary>
        public void Send()
        {
            // This stub only checks that To has some text and does not resolve the names, whereas
            // Outlook resolves every recipient on Send and fails on names it cannot resolve.
            if (string.IsNullOrWhiteSpace(To))
                throw new COMException("Outlook does not recognize one or more names.");
            if (!State.Events.OnSend())
                return;
            SentOn = DateTime.Now;
            State.Close(OlInspectorClose.olDiscard);
            State.MoveTo(State.Session.Default(OlDefaultFolders.olFolderSentMail));
        }

        public void Display([Optional] object Modal) => State.Display();
        public void Close(OlInspectorClose SaveMode) => State.Close(SaveMode);
    }
}
