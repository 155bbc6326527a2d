/*
 * Event data for a double-click on an HTML document, carrying only an IsHandled flag that handlers
 * can set.
 */
using System;
using BelreVo.SDM.WPF.Controls;
using BelreVo.SDM.WPF.Controls.Search;
using BelreVo.SDM.WPF.Utilities;
using BelreVo.SDM.WPF.ViewModels.Document;
using SDMUtilities.Utilities;
using System.Web;
using DMUtilities;

namespace BelreVo.SDM.WPF.Events
{
    public class HtmlDocumentDoubleClickEventArgs : EventArgs
    {
        public bool IsHandled { get; set; }
    }
}
