/*
 * Declares a callback that takes a content source and returns nothing.
 */
using System.Runtime.Versioning;

namespace BelreVo.TaskPane.Panes.OutlookMain.Utilities
{
    public delegate void ContentSourceConfirmationFunc(ContentSource contentSource);
}
