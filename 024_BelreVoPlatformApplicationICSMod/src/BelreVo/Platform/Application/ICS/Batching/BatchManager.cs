/*
 * Names three batch job kinds, None, Export and Print, with explicit values 0 to 2 and Description
 * attributes equal to their names. It also declares the handler signatures for page-content
 * completion, batch actions and page-count updates.
 */
using System.Collections.Concurrent;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.General;
using System.ComponentModel;

namespace BelreVo.Platform.Application.ICS.Batching
{
    public enum BatchJobType
    {
        [Description("None")] None = 0,
        [Description("Export")] Export = 1,
        [Description("Print")] Print = 2
    }

    public delegate void GeneratePageContentCompletedHandler(object sender, GeneratePageContentCompletedEventArgs e);
    public delegate void DoBatchActionAsyncHandler(object sender, DoBatchActionAsyncEventArgs e);
    public delegate void PageCountUpdatedHandler(object sender, PageCountUpdatedEventArgs e);
}
