using System;
using System.Diagnostics.CodeAnalysis;
using System.Windows.Forms;
using BelreVo.TaskPane.Lib;

namespace BelreVo.TaskPane.DockingContainer
{
	/// <summary>
	/// This class provides the static method for generating an instance of a DockingManager
	/// </summary>
	public static class DockingManagerFactory
	{
		/// <summary>
		/// Method for creating an instance of DockingManager
		/// </summary>
		/// <param name="formToHost">The form to host</param>
		/// <returns>The docking manager for the current Office application</returns>
		[SuppressMessage("Microsoft.Naming", "CA1716:IdentifiersShouldNotMatchKeywords", MessageId = "formToHost")]
		public static DockingManager NewDockManager(Form formToHost)
		{
			DockingManager manager = null;
			switch (Globals.OfficeAppInfo.Name)
			{
				case "Microsoft Excel":
					// Excel in single-document mode gets Excel15DockingManager; multi-document
					// Excel gets Excel11DockingManager.
					if (Globals.OfficeApplication.IsSingleDocumentInterface)
					{
						manager = new Excel15DockingManager();
					}
					else
					{
						manager = new Excel11DockingManager();
					}
					break;
				case "Microsoft Word":
					manager = new WordDockingManager();
					break;
				case "Microsoft PowerPoint":
					// PowerPoint version 12 needs its own manager, which only repositions on
					// reparenting.
					if (Globals.OfficeAppInfo.VersionNumber == 12)
					{
						manager = new PPT12DockingManager();
					}
					else
					{
						manager = new PPTDockingManager();
					}
					break;
				case "Microsoft Outlook":
				// Outlook and any unknown application throw, so callers never receive a null
				// manager.
				default:
					throw new NotSupportedException("Sidebar is only supported in MS Excel/Word/PPT/Outlook. None of these Office Applications has been detected");
			}

			// Setup runs before the manager is returned, so every caller gets one already bound to
			// the form.
			manager.Setup(formToHost);
			return manager;
		}
	}
}
