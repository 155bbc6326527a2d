/*
 * Builds a JSON-ready record of one threaded Excel comment from a late-bound range object. The
 * record holds the sheet-qualified cell address, the text, the author, the date as a string, the
 * comment's position on its sheet and its replies. The constructor reads the range's threaded
 * comment, and two static helpers fill the replies and the index by walking 1-based collections.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models.WorkbookObjects
{
    public class Comment
    {
        [JsonProperty("address")]
        public string Address { get; set; }

        [JsonProperty("text")]
        public string Text { get; set; }

        [JsonProperty("author")]
        public string Author { get; set; }

        [JsonProperty("date")]
        public string Date { get; set; }

        [JsonProperty("index")]
        public int Index { get; set; }

        /// <summary>
        /// Stays null when there are no replies, so the key is left out of the JSON.
        /// </summary>
        [JsonProperty("replies", NullValueHandling = NullValueHandling.Ignore)]
        public List<CommentReply> Replies { get; set; }


        public Comment(dynamic range, int? index = null)
        {
            dynamic commentThreaded = range.CommentThreaded;
            Address = $"{range.Worksheet.Name}!{range.Address}";
            Text = commentThreaded.Text;
            Author = commentThreaded.Author.Name;
            Date = commentThreaded.Date.ToString();
            // A supplied index skips the scan over every threaded comment on the sheet.
            Index = index ?? ExtractIndex(commentThreaded, range.Worksheet);
            Replies = ExtractReplies(commentThreaded);
        }

        private static List<CommentReply> ExtractReplies(dynamic commentThreaded)
        {
            dynamic replies = commentThreaded.Replies;
            if (replies.Count < 1)
                return null;
            List<CommentReply> replies_data = new List<CommentReply>();
            for (int i = 1; i <= replies.Count; i++)
            {
                dynamic reply = replies.Item(i);
                replies_data.Add(new CommentReply()
                {
                    Text = reply.Text,
                    Author = reply.Author.Name,
                    Date = reply.Date.ToString()
                });
            }
            return replies_data;
        }

        /// <summary>
        /// Matches by the parent cell's address and returns its 1-based position, or -1 when no
        /// comment on the sheet matches.
        /// </summary>
        private static int ExtractIndex(dynamic commentThreaded, dynamic ws)
        {
            dynamic comments = ws.CommentsThreaded;

            for (int i = 1; i <= comments.Count; i++)
            {
                dynamic comment = comments.Item(i);
                if (comment.Parent.Address == commentThreaded.Parent.Address)
                    return i;
            }
            return -1;
        }
    }
}
