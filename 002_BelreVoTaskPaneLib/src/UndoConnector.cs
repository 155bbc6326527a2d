using System;
using System.Runtime.InteropServices;
using Microsoft.Office.Interop.Excel;
using DMFactory;
using BelreVo.Utilities.Office.Excel;

namespace BelreVo.TaskPane.Lib
{
	/// <summary>
	/// Wrapper around the Undo/Redo engine. If the Undo/Redo engine is not available or the System does not allow
	/// undo/redo actions, this wrapper will not perform those actions (hence everything is static).
	/// </summary>
	public class UndoConnector
	{
		/// <summary>
		/// Set only by the static constructor; while _connected is false every operation below does
		/// nothing.
		/// </summary>
		private static readonly DMInterfaces.IRedoUndoController Undo = null;
		private static readonly bool _connected = false;

		/// <summary>
		/// Brackets an undo entry so that a using block ends it even when the wrapped action
		/// throws.
		/// </summary>
		private class UndoUnit : IDisposable
		{
			public UndoUnit(Range range, string undoEntryText)
			{
				BeginUndo(range, undoEntryText);
			}

			public void Dispose()
			{
				EndUndo();
			}
		}

		/// <summary>
		/// Class which handles the recording of the Undo. A test version shows this class has to be registered for COM interop.
		/// Also, if this class does not exist when an action is recorded, the menu does not show up in the Edit menu.
		/// </summary>
		[ComVisible(true), ProgId("Sidebar.UndoHandler"), ClassInterface(ClassInterfaceType.AutoDispatch), Guid("FA2695C9-CA5D-4ac0-941D-983935282B7B")]
		public class UndoHandler : DMInterfaces.IRedoUndoHandler
		{
			public string DMProductName { get { return "SidebarUndo"; } }

			public void RunMacro(string macroName) { throw new NotSupportedException(); }

			public bool DoNotAutoColor(int color) { throw new NotSupportedException(); }
		}

		static UndoConnector()
		{
			try
			{
				// Any failure here is logged and leaves the connector disconnected rather than
				// failing type initialization.
				var uro = Factory.GetUndoRedoController(Globals.OfficeApp as Application);
				
				if (uro != null)
				{
					Undo = uro;

					var hook = new UndoHandler();
					// The subscription name matches the handler's DMProductName.
					Undo.Subscribe("SidebarUndo", hook);
					_connected = true;
				}
				else
					TPLogger.Error("Failed to subscribe to the Undo/Redo engine.");
			}
			catch (Exception e){ TPLogger.Error(e); }
		}

		/// <summary>
		/// Wraps the undo/redo entity with a using statement.
		/// </summary>
		public static IDisposable UndoWrapper(Range range, string undoEntryText)
		{
			return new UndoUnit(range, undoEntryText);
		}

		/// <summary>
		/// Begin undo.
		/// </summary>
		public static void BeginUndo(Range range, string undoEntryText)
		{
			if (! _connected)
				return;

			// range is used before the connection check passes it on, so a null range fails here.
			TPLogger.Debug("About to undo entry for range " + range.SafeGetAddress()); 

			Undo.CaptureGenericUndo(range, undoEntryText);
		}

		/// <summary>
		/// Start an Undo entry attached to ActiveCell.
		/// </summary>
		/// <param name="undoEntryText">String to be displayed in the Undo/Redo menu item.</param>
		public static void BeginUndo(string undoEntryText)
		{
			// Uses the current active cell, which needs a running spreadsheet application with an
			// active sheet.
			BeginUndo(Globals.ExcelApplication.ActiveCell, undoEntryText);
		}

		/// <summary>
		/// End an Undo entry.
		/// </summary>
		public static void EndUndo()
		{
			if (! _connected)
				return;

			Undo.SetGenericUndo();
		}

		public static void ClearStacks()
		{
			if (! _connected)
				return;

			Undo.ClearStacks();
		}
	}

}
