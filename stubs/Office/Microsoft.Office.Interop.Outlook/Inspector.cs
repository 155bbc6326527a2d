// Stands in for Office (Outlook): the window of one item, and the class behind it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Outlook
{
    [ComImport, Guid("42BD10B2-FC9D-4BFA-B595-3EBE3236BC24")]
    public interface _Inspector
    {
        /// <summary>The item shown: a MailItem or an AppointmentItem.</summary>
        dynamic CurrentItem { get; }

        /// <summary>"Subject - Message" or "Subject - Appointment".</summary>
        string Caption { get; }

        void Close(OlInspectorClose SaveMode);

        Microsoft.Office.Core.CommandBars CommandBars { get; }

        /// <summary>The Word document that edits the item's body (a Microsoft.Office.Interop.Word.Document),
        /// made when first asked, with the body's text; pictures put in it stay in it.</summary>
        dynamic WordEditor { get; }

        /// <summary>True: the stand-in edits every item in Word, as Outlook does since 2007.</summary>
        bool IsWordMail();

        OlEditorType EditorType { get; }
    }

    public delegate void InspectorEvents_10_ActivateEventHandler();

    public delegate void InspectorEvents_10_CloseEventHandler();

    [ComImport, Guid("5A43801C-B7FA-4C93-A6B7-F7B53FCF1F8A")]
    public interface InspectorEvents_10_Event
    {
        event InspectorEvents_10_ActivateEventHandler Activate;
        event InspectorEvents_10_CloseEventHandler Close;
    }

    [ComImport, Guid("4856378E-B203-4C38-AE86-F7A75C87B53A")]
    public interface Inspector : _Inspector, InspectorEvents_10_Event
    {
    }

    public class InspectorClass : Inspector
    {
        private readonly InspectorsClass _inspectors;

        internal InspectorClass(InspectorsClass inspectors, object item)
        {
            _inspectors = inspectors;
            CurrentItem = item;
        }

        public dynamic CurrentItem { get; }

        public string Caption
        {
            get
            {
                string subject = CurrentItem is MailItemClass mail ? mail.Subject : ((AppointmentItemClass)CurrentItem).Subject;
                string kind = CurrentItem is MailItemClass ? "Message" : "Appointment";
                return (string.IsNullOrEmpty(subject) ? "Untitled" : subject) + " - " + kind;
            }
        }

        public Microsoft.Office.Core.CommandBars CommandBars { get; } = new Microsoft.Office.Core.CommandBarsClass();
        private Microsoft.Office.Interop.Word.Document _wordEditor;

        public dynamic WordEditor
        {
            get
            {
                if (_wordEditor == null)
                {
                    _wordEditor = new Microsoft.Office.Interop.Word.ApplicationClass().Documents.Add();
                    _wordEditor.Content.Text = CurrentItem is MailItemClass mail ? mail.Body : ((AppointmentItemClass)CurrentItem).Body;
                }
                return _wordEditor;
            }
        }

        public bool IsWordMail() => true;
        public OlEditorType EditorType => OlEditorType.olEditorWord;

        private InspectorEvents_10_ActivateEventHandler _activate;
        private InspectorEvents_10_CloseEventHandler _close;

        event InspectorEvents_10_ActivateEventHandler InspectorEvents_10_Event.Activate { add => _activate += value; remove => _activate -= value; }
        event InspectorEvents_10_CloseEventHandler InspectorEvents_10_Event.Close { add => _close += value; remove => _close -= value; }

        internal void OnActivate() => _activate?.Invoke();

        internal void OnClose() => _close?.Invoke();

        /// <summary>
        /// This goes through the item's Close, which raises the item's Close event and drops the
        /// inspector from the list but does not raise this inspector's own Close event, which
        /// Outlook raises; olPromptForSave acts as olDiscard here, with no prompt to the user.
        /// </summary>
        public void Close(OlInspectorClose SaveMode)
        {
            ((IItem)CurrentItem).State.Close(SaveMode);
        }
    }
}
