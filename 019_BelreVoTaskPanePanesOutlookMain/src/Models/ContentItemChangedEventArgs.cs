/*
 * Event payload carrying the content item current before a change and the one that replaced it,
 * both stored as given; either may be null.
 */
using System;
namespace BelreVo.TaskPane.Panes.OutlookMain.Models
{
    public class ContentItemChangedEventArgs : EventArgs
    {
        private readonly ContentItem? _oldContentItem;
        private readonly ContentItem? _newContentItem;

        public ContentItem? OldContentItem
        {
            get
            {
                return _oldContentItem;
            }
        }

        public ContentItem? NewContentItem
        {
            get
            {
                return _newContentItem;
            }
        }

        public ContentItemChangedEventArgs(ContentItem? oldContentItem, ContentItem? newContentItem)
        {
            _oldContentItem = oldContentItem;
            _newContentItem = newContentItem;
        }
    }
}
