/*
 * JSON models for Excel cell comments: Note copies one comment's sheet-qualified address, text,
 * author and 1-based position into plain properties, while CommentReply holds text, author and
 * date as strings.
 */
using Microsoft.Office.Interop.Excel;
using Newtonsoft.Json;
using System;
using System.Linq;
using ExcelComment = Microsoft.Office.Interop.Excel.Comment;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models.WorkbookObjects
{
    public class CommentReply
    {   
        [JsonProperty("text")]
        public string Text { get; set; }

        [JsonProperty("author")]
        public string Author { get; set; }

        [JsonProperty("date")]
        public string Date { get; set; }
    }

    public class Note
    {

        [JsonProperty("address")]
        public string Address { get; set; }

        [JsonProperty("text")]
        public string Text { get; set; }

        [JsonProperty("author")]
        public string Author { get; set; }

        [JsonProperty("index")]
        public int Index { get; set; }

        public Note(ExcelComment comment, int? index = null)
        {
            if (comment != null)
            {
                Range parent = comment.Parent;
                // Relative A1 address prefixed with the sheet name, so a comment on B3 of Sheet1
                // gives Sheet1!B3.
                Address = parent.Worksheet.Name + "!" + parent.get_Address(false, false, XlReferenceStyle.xlA1, default(object), default(object));
                Text = comment.Text(default(object), default(object), default(object));
                Author = comment.Author;
                Index = (index ?? ExtractIndex(comment, parent.Worksheet));
            }
            else
                throw new ArgumentNullException("comment");
        }

        /// <summary>
        /// Finds the comment's position in its sheet's Comments collection by comparing parent cell
        /// addresses and adds 1, so the first comment is 1 and a comment not found yields 0.
        /// </summary>
        private static int ExtractIndex(ExcelComment comment, Worksheet ws = null) => ((Worksheet)(ws ?? comment?.Parent?.Worksheet)).Comments.Cast<ExcelComment>().ToList().FindIndex(c => c.Parent.Address == comment.Parent.Address) + 1;


    }
}
