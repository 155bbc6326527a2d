/*
 * Wraps one Outlook mail COM item; headers and both body forms are read live from it. The base
 * Dispose calls DoCleanup once its reference count reaches zero, releasing the COM object.
 */
using System;
using System.Collections.Generic;
using System.Net.Mail;
using System.Runtime.InteropServices;
using Microsoft.Office.Interop.Outlook;
using OOM = Microsoft.Office.Interop.Outlook;

namespace BelreVo.Utilities.Office.Outlook
{
    public class OutlookMail : OutlookItem
    {
        #region Overriding Properties
        /// <summary>
        /// Backing COM object.
        /// </summary>
        protected override object OutlookModelObject
        {
            get { return _oomMailItem; }
            // The dynamic conversion is checked only at run time, so a non-mail value fails here.
            set { _oomMailItem = (dynamic)value; }
        }
        private OOM.MailItem _oomMailItem;

        /// <summary>
        /// Mail headers.
        /// </summary>
        public override Dictionary<String, Object> Headers
        {
            get
            {
                // Built anew on each read, so each call queries the COM item and edits to the
                // result never reach it.
                return new Dictionary<string, object>
                { 
                    {"Received",     _oomMailItem.ReceivedTime},
                    {"SentOn",       _oomMailItem.SentOn},
                    {"Type",         Type.ToString()}
                };
            }
        }

        /// <summary>
        /// Get the body as HTML
        /// </summary>
        public override string HyperTextContent
        {
            get
            {
                return _oomMailItem.HTMLBody;
            }
        }

        /// <summary>
        /// Get the body as plain text.
        /// </summary>
        public override string PlainTextContent
        {
            get
            {
                return _oomMailItem.Body;
            }
        }

        /// <summary>
        /// Message type.
        /// </summary>
        public override OutlookObjType Type { get { return OutlookObjType.Mail; } }
        #endregion

        #region Constructor
        /// <summary>
        /// The base constructor starts the count at zero, so one Dispose without AddRef releases
        /// the item.
        /// </summary>
        public OutlookMail(OutlookObjKey key, MailItem oomMailItem) : base(key)
        {
            _oomMailItem = oomMailItem;
        }
        #endregion

        protected override void DoCleanup()
        {
            // After cleanup the field is null, so a repeated cleanup does nothing and the item is
            // released once.
            if (_oomMailItem == null)
            {
                return;
            }

            OfficeApplication.ReleaseComObject(_oomMailItem);
            _oomMailItem = null;
        }
    }
}
