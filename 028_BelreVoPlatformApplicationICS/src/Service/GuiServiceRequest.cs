/*
 * Base for requests that need a parent window handle. The handle is sent as PARENT_HWND, and the
 * request is executable only when the handle is positive.
 */
using System.Collections.Generic;

namespace BelreVo.Platform.Application.ICS.Service
{
	public abstract class GuiServiceRequest : IcsServiceRequest
	{
		public System.IntPtr ParentHwnd { get; set; }

		public override IDictionary<string, string> Arguments
		{
			get
			{
				return new Dictionary<string, string> { { "PARENT_HWND", ParentHwnd.ToString() } };
			}
		}

		public override bool IsExecutable()
		{
			return ParentHwnd.ToInt32() > 0;
		}
	}
}
