using System;
using DataAccess;
using BelreVo.SDM.WPF.Controls;
using BelreVo.SDM.WPF.Controls.Note;
using BelreVo.SDM.WPF.Controls.Result;
using BelreVo.SDM.WPF.Controls.Search;
using BelreVo.SDM.WPF.Model.Document;
using BelreVo.SDM.WPF.Utilities;
using BelreVo.SDM.WPF.Utilities.Intercom;
using BelreVo.SDM.WPF.ViewModels.Document;
using SDMUtilities.Utilities;
using System.Web;
using EvtaTra.DTOs;
using RalroMexWebsite.Web.Models;
using DMUtilities;
using SDMUtilities.Utilities.Environment;
using DataAccess.DTOs.Results;

namespace BelreVo.SDM.WPF.Events
{
    /// <summary>
    /// A handler sets IsHandled to tell the raiser that it has dealt with the double-click itself.
    /// </summary>
    public class HtmlDocumentDoubleClickEventArgs : EventArgs
    {
        public bool IsHandled { get; set; }
    }
}
