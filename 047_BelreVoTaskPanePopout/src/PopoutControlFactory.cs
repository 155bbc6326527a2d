/*
 * Chooses a popout manager class by the host Office application's name, and for Excel also by
 * version: 15 or later versus earlier. It then runs the manager's Setup with the key, control and
 * title before returning it. Any other host throws NotSupportedException before a manager is
 * created.
 */
#region Imports

using System;
using System.Windows.Controls;

using BelreVo.TaskPane.Lib;

#endregion Imports

namespace BelreVo.TaskPane.Popout
{
	public static class PopoutControlFactory
	{
		public static PopoutControlManager NewPopoutControlManager(string keyName, UserControl control, string title)
		{
			PopoutControlManager popoutControlManager = null;
			switch (Globals.OfficeAppInfo.Name)
			{
				case "Microsoft Excel":
					if (Globals.OfficeAppInfo.VersionNumber >= 15)
						popoutControlManager = new Excel15PopoutWindow();
					else
						popoutControlManager = new Excel11PopoutWindow();
					break;
				case "Microsoft Word":
					popoutControlManager = new WordPopoutWindow();
					break;
				case "Microsoft PowerPoint":
					popoutControlManager = new PPTPopoutWindow();
					break;
				default:
					throw new NotSupportedException("Sidebar is only supported in MS Excel/Word/PPT/Outlook. None of these Office Applications has been detected");
			}
			popoutControlManager.Setup(keyName, control, title);
			return popoutControlManager;
		}
	}
}
