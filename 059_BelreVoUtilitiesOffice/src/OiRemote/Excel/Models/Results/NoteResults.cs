/*
 * Result types for reading, setting and deleting cell notes, all sharing the success and error
 * fields of NoteResults; GetNoteResult adds the notes found, built either from one Excel comment
 * or from a ready list.
 */
using System.Collections.Generic;
using Comment = Microsoft.Office.Interop.Excel.Comment;
using Newtonsoft.Json;
using BelreVo.Utilities.Office.OiRemote.Excel.Models.WorkbookObjects;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models.Results
{
	public class NoteResults
	{
		[JsonProperty("success")]
		public bool Success { get; }

		[JsonProperty("error", NullValueHandling = NullValueHandling.Ignore)]
		public string Error { get; }

		public NoteResults(bool isSuccess, string error = null)
		{
			this.Success = isSuccess;
			this.Error = error;
		}
	}

	public class GetNoteResult : NoteResults
	{
		[JsonProperty("content", NullValueHandling = NullValueHandling.Ignore)]
		public List<Note> Content { get; }

		public GetNoteResult(bool isSuccess, string error = null)
			: base(isSuccess, error)
		{
		}

		public GetNoteResult(Comment comment)
			: base(true)
		{
			// A null comment still counts as success with no content, and since null values are
			// ignored on serialization the content key is then absent.
			this.Content = comment == null ? null : new List<Note> { new Note(comment) };
		}

		public GetNoteResult(List<Note> notes)
			: base(true)
		{
			this.Content = notes;
		}
	}

	public class SetNoteResult : NoteResults
	{
		public SetNoteResult(bool isSuccess, string error = null)
			: base(isSuccess, error)
		{
		}
	}

	public class DeleteNoteResult : NoteResults
	{
		public DeleteNoteResult(bool isSuccess, string error = null)
			: base(isSuccess, error)
		{
		}
	}
}
