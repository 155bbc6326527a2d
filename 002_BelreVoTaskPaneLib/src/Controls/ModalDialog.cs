/*
 * Builds each modal dialog on Globals.OfficeApplication and throws NullReferenceException when
 * that global is null.
 */
using System;
using BelreVo.Utilities.Office;

namespace BelreVo.TaskPane.Lib.Controls
{
	public class ModalDialog : OfficeModalDialog
	{
        public ModalDialog() : base(Globals.OfficeApplication)
		{
            if (Globals.OfficeApplication == null)
                throw new NullReferenceException("Globals.OfficeApplication has not been set yet");
		}
	}
}
