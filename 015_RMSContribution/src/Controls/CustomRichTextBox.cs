/*
 * Extends the WinForms RichTextBox to host the rich edit class from msftedit.dll, and adds
 * numbered paragraph lists, page-by-page printing, stepwise text search and a read-only lock.
 * Numbering goes through a PARAFORMAT2 block passed by SendMessage, read with EM_GETPARAFORMAT and
 * written with EM_SETPARAFORMAT for the current selection. Printing hooks a PrintDocument:
 * BeginPrint resets a character position, and each PrintPage renders from that position with
 * EM_FORMATRANGE and asks for another page while text remains. Search likewise keeps its position
 * between calls.
 */
using System;
using System.Drawing.Printing;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace RMSContribution.Controls
{
	public class CustomRichTextBox : RichTextBox
	{
		/// <summary>
		/// Managed copy of the PARAFORMAT2 layout, marshalled field by field, so field order and
		/// sizes must stay as they are. It is a class so SendMessage can pass it by reference and
		/// EM_GETPARAFORMAT can fill it in, and cbSize is preset on every new instance.
		/// </summary>
		[StructLayout(LayoutKind.Sequential)]
		class PARAFORMAT2
		{
			public int cbSize = Marshal.SizeOf(typeof(PARAFORMAT2));
			public int dwMask = 0;
			public short wNumbering = 0;
			public short wReserved = 0;
			public int dxStartIndent = 0;
			public int dxRightIndent = 0;
			public int dxOffset = 0;
			public short wAlignment = 0;
			public short cTabCount = 0;

			/// <summary>
			/// Must stay 32 entries wide to keep the following fields at their native offsets.
			/// </summary>
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 32)]
			public int[] rgxTabs = null;

			public int dySpaceBefore = 0;
			public int dySpaceAfter = 0;
			public int dyLineSpacing = 0;
			public short sStyle = 0;
			public byte bLineSpacingRule = 0;
			public byte bOutlineLevel = 0;
			public short wShadingWeight = 0;
			public short wShadingStyle = 0;
			public short wNumberingStart = 0;
			public short wNumberingStyle = 0;
			public short wNumberingTab = 0;
			public short wBorderSpace = 0;
			public short wBorderWidth = 0;
			public short wBorders = 0;
		}

		/// <summary>
		/// Values go into wNumberingStyle and differ only in their upper byte.
		/// </summary>
		public enum AdvRichTextBulletStyle
		{
			RightParenthesis = 0x0000,
			DoubleParenthesis = 0x0100,
			Period = 0x0200,
			Plain = 0x0300,
			NoNumber = 0x0400
		}

		/// <summary>
		/// Values go into wNumbering; ToggleNumberedBullet treats a read-back of 0 or Normal as not
		/// numbered and switches numbering on.
		/// </summary>
		public enum AdvRichTextBulletType
		{
			Normal = 0x0001,
			Number = 0x0002,
			LowerCaseLetter = 0x0003,
			UpperCaseLetter = 0x0004,
			LowerCaseRoman = 0x0005,
			UpperCaseRoman = 0x0006
		}

		/// <summary>
		/// Shared by all instances: the library is loaded once per process, on the first
		/// CreateParams read, and kept loaded.
		/// </summary>
		static IntPtr moduleHandle;

		/// <summary>
		/// Defaults give a Number list with Period style starting at 1.
		/// </summary>
		private AdvRichTextBulletType _BulletType = AdvRichTextBulletType.Number;
		private AdvRichTextBulletStyle _BulletStyle = AdvRichTextBulletStyle.Period;
		private short _BulletNumberStart = 1;

		private const uint PFM_STARTINDENT = 0x00000001;
		private const uint PFM_RIGHTINDENT = 0x00000002;
		private const uint PFM_OFFSET = 0x00000004;
		private const uint PFM_ALIGNMENT = 0x00000008;
		private const uint PFM_TABSTOPS = 0x00000010;
		private const uint PFM_NUMBERING = 0x00000020;
		private const uint PFM_OFFSETINDENT = 0x80000000;

		// PARAFORMAT2 from here onwards.
		private const uint PFM_SPACEBEFORE = 0x00000040;
		private const uint PFM_SPACEAFTER = 0x00000080;
		private const uint PFM_LINESPACING = 0x00000100;
		private const uint PFM_STYLE = 0x00000400;
		private const uint PFM_BORDER = 0x00000800; // (*)
		private const uint PFM_SHADING = 0x00001000; // (*)
		private const uint PFM_NUMBERINGSTYLE = 0x00002000; // (*)
		private const uint PFM_NUMBERINGTAB = 0x00004000; // (*)
		private const uint PFM_NUMBERINGSTART = 0x00008000; // (*)
		private const uint PFM_RTLPARA = 0x00010000;
		private const uint PFM_KEEP = 0x00020000; // (*)
		private const uint PFM_KEEPNEXT = 0x00040000; // (*)
		private const uint PFM_PAGEBREAKBEFORE = 0x00080000; // (*)
		private const uint PFM_NOLINENUMBER = 0x00100000; // (*)
		private const uint PFM_NOWIDOWCONTROL = 0x00200000; // (*)
		private const uint PFM_DONOTHYPHEN = 0x00400000; // (*)
		private const uint PFM_SIDEBYSIDE = 0x00800000; // (*)
		private const uint PFM_TABLE = 0x40000000;
		private const uint PFM_TEXTWRAPPINGBREAK = 0x20000000;
		private const uint PFM_TABLEROWDELIMITER = 0x10000000;
		private const uint PFM_COLLAPSED = 0x01000000; // (*)
		private const uint PFM_OUTLINELEVEL = 0x02000000; // (*)
		private const uint PFM_BOX = 0x04000000; // (*)
		private const uint PFM_RESERVED2 = 0x08000000; // (*)

		protected override CreateParams CreateParams
		{
			get
			{
				// A handle below 32 counts as a failed load and the stock class is kept; a zero
				// handle leaves moduleHandle unset, so the next read tries again.
				if (moduleHandle == IntPtr.Zero)
				{
					moduleHandle = LoadLibrary("msftedit.dll");
					if ((long)(IntPtr)moduleHandle < 32)
					{
						Logger.Info("Could not load msftedit.dll.");
						return base.CreateParams;
					}
				}
				CreateParams createParams = base.CreateParams;
				// Switches to the window class that msftedit.dll registers, which is why the
				// library must be loaded first.
				createParams.ClassName = "RichEdit50W";
				// Scroll bar style bits are added only for multiline boxes, the horizontal one
				// only when word wrap is off; each also gets the 8192 bit when ScrollBars has its
				// 0x10 flag.
				if (Multiline)
				{
					if ((ScrollBars & RichTextBoxScrollBars.Horizontal) != 0 && !WordWrap)
					{
						createParams.Style |= 1048576;
						if (((int)ScrollBars & 0x10) != 0)
						{
							createParams.Style |= 8192;
						}
					}
					if ((ScrollBars & RichTextBoxScrollBars.Vertical) != 0)
					{
						createParams.Style |= 2097152;
						if (((int)ScrollBars & 0x10) != 0)
						{
							createParams.Style |= 8192;
						}
					}
				}
				// For FixedSingle the 0x800000 style bit, when present, is cleared (-8388609 is
				// its complement) and the 512 extended style bit is set in its place.
				if (BorderStyle.FixedSingle == BorderStyle && (createParams.Style & 0x800000) != 0)
				{
					createParams.Style &= -8388609;
					createParams.ExStyle |= 512;
				}
				return createParams;
			}
		}

		[DllImport("User32.dll")]
		private static extern IntPtr SendMessage(IntPtr hWnd, int msg, IntPtr wp, IntPtr lp);

		[DllImport("user32.dll", CharSet = CharSet.Auto)]
		private static extern IntPtr SendMessage(HandleRef hWnd, int msg, int wParam, [In][Out][MarshalAs(UnmanagedType.LPStruct)] PARAFORMAT2 lParam);

		[DllImport("kernel32.dll", CharSet = CharSet.Auto, SetLastError = true)]
		private static extern IntPtr LoadLibrary(string path);

		/// <summary>
		/// Setting either property reapplies numbering to the current selection at once, creating
		/// the window handle if it does not exist yet.
		/// </summary>
		public AdvRichTextBulletType BulletType
		{
			get
			{
				return _BulletType;
			}

			set
			{
				_BulletType = value;
				NumberedBullet(true);
			}
		}

		public AdvRichTextBulletStyle BulletStyle
		{
			get
			{
				return _BulletStyle;
			}

			set
			{
				_BulletStyle = value;
				NumberedBullet(true);
			}
		}

		/// <summary>
		/// Reads the selection's paragraph format and flips numbering: a value of 0 or 1 switches
		/// the numbered list on, any other value switches it off.
		/// </summary>
		public void ToggleNumberedBullet()
		{
			PARAFORMAT2 tFormat = new PARAFORMAT2();
			tFormat.cbSize = Marshal.SizeOf(tFormat);
			tFormat.dwMask = (int)(PFM_NUMBERING | PFM_ALIGNMENT);
			// Get Paragraph formatting info
			SendMessage(new HandleRef(this, this.Handle), EM_GETPARAFORMAT, 0, tFormat);

			if (tFormat.wNumbering == 0 || tFormat.wNumbering == 1)
			{
				NumberedBullet(true);
			}
			else
			{
				NumberedBullet(false);
			}
		}

		/// <summary>
		/// Factor applied to PrintPageEventArgs bounds before they go into FORMATRANGE; a 100-unit
		/// margin becomes 1440.
		/// </summary>
		private const double anInch = 14.4;

		/// <summary>
		/// The mask covers numbering, start, style, tab and offset, so turning off writes zeros
		/// into all of them; turning on takes the indent from BulletIndent and fixes the numbering
		/// tab at 500.
		/// </summary>
		public void NumberedBullet(bool TurnOn)
		{
			PARAFORMAT2 fmt = new PARAFORMAT2();
			fmt.dwMask = (int)(PFM_NUMBERINGSTART | PFM_NUMBERING | PFM_OFFSET | PFM_NUMBERINGSTYLE | PFM_NUMBERINGTAB);
			if (!TurnOn)
			{
				fmt.wNumbering = 0;
				fmt.dxOffset = 0;
			}
			else
			{
				fmt.wNumbering = (short)_BulletType;
				fmt.dxOffset = this.BulletIndent;
				fmt.wNumberingStyle = (short)_BulletStyle;
				fmt.wNumberingStart = _BulletNumberStart;
				fmt.wNumberingTab = 500;
			}
			SendMessage(new HandleRef(this, this.Handle), EM_SETPARAFORMAT, 0, fmt);
		}

		[StructLayout(LayoutKind.Sequential)]
		struct CHARRANGE
		{
			public int cpMin;
			public int cpMax;
		}

		[StructLayout(LayoutKind.Sequential)]
		struct FORMATRANGE
		{
			public IntPtr hdc;        //the HDC to draw on
			public IntPtr hdcTarget;  //the target device HDC
			public RECT rc;           //the area within which to draw
			public RECT rcPage;       //the entire area of the page
			public CHARRANGE chrg;    //the range of text to draw
		}

		[StructLayout(LayoutKind.Sequential)]
		private struct RECT
		{
			public int Left;
			public int Top;
			public int Right;
			public int Bottom;
		}

		private const int WM_USER = 0x0400;
		private const int EM_SETPARAFORMAT = 0x0400 + 71;
		private const int EM_GETPARAFORMAT = 0x400 + 61;
		private const int EM_FORMATRANGE = WM_USER + 57;

		private PrintDocument _PrintDocument = null;

		/// <summary>
		/// Renders characters charFrom to charTo into the margin area and returns the index of the
		/// first character that did not fit, which the PrintPage handler uses as the next page's
		/// start.
		/// </summary>
		public int Print(int charFrom, int charTo, PrintPageEventArgs e)
		{
			//Calculate the area to render and print
			RECT rectToPrint;
			rectToPrint.Top = (int)(e.MarginBounds.Top * anInch);
			rectToPrint.Bottom = (int)(e.MarginBounds.Bottom * anInch);
			rectToPrint.Left = (int)(e.MarginBounds.Left * anInch);
			rectToPrint.Right = (int)(e.MarginBounds.Right * anInch);

			//Calculate the size of the page
			RECT rectPage;
			rectPage.Top = (int)(e.PageBounds.Top * anInch);
			rectPage.Bottom = (int)(e.PageBounds.Bottom * anInch);
			rectPage.Left = (int)(e.PageBounds.Left * anInch);
			rectPage.Right = (int)(e.PageBounds.Right * anInch);

			IntPtr hdc = e.Graphics.GetHdc();

			FORMATRANGE fmtRange = new FORMATRANGE();
			fmtRange.chrg.cpMax = charTo;                //Indicate character from to character to
			fmtRange.chrg.cpMin = charFrom;
			fmtRange.hdc = hdc;                    //Use the same DC for measuring and rendering
			fmtRange.hdcTarget = hdc;              //Point at printer hDC
			fmtRange.rc = rectToPrint;             //Indicate the area on page to print
			fmtRange.rcPage = rectPage;            //Indicate size of page

			IntPtr res = IntPtr.Zero;

			IntPtr wparam = IntPtr.Zero;
			// A wParam of 1 asks the control to render, not only measure.
			wparam = new IntPtr(1);

			//Get the pointer to the FORMATRANGE structure in memory
			IntPtr lparam = IntPtr.Zero;
			// This SendMessage overload takes a raw pointer, so FORMATRANGE is copied into
			// unmanaged memory and freed right after the synchronous call.
			lparam = Marshal.AllocCoTaskMem(Marshal.SizeOf(fmtRange));
			Marshal.StructureToPtr(fmtRange, lparam, false);

			//Send the rendered data for printing 
			res = SendMessage(this.Handle, EM_FORMATRANGE, wparam, lparam);

			//Free the block of memory allocated
			Marshal.FreeCoTaskMem(lparam);

			//Release the device context handle obtained by a previous call
			e.Graphics.ReleaseHdc(hdc);

			return res.ToInt32();
		}

		public PrintDocument PrintDocument
		{
			get
			{
				return _PrintDocument;
			}
			set
			{
				_PrintDocument = value;

				// Assigning a document subscribes its BeginPrint and PrintPage events, which drive
				// the page loop below.
				if (_PrintDocument != null)
				{
					_PrintDocument.BeginPrint += new PrintEventHandler(_PrintDocument_BeginPrint);
					_PrintDocument.PrintPage += new PrintPageEventHandler(_PrintDocument_PrintPage);
				}
			}
		}

		/// <summary>
		/// Character position where the next page starts, reset to 0 at BeginPrint so each print
		/// job starts at the beginning.
		/// </summary>
		private int checkPrint;

		private void _PrintDocument_PrintPage(object sender, System.Drawing.Printing.PrintPageEventArgs e)
		{
			// Print each page of the RichTextBox
			checkPrint = Print(checkPrint, this.TextLength, e);

			// Pages continue while the returned position is short of the text length; 5000
			// characters with 2100 fitting per page give pages starting at 0, 2100 and 4200.
			if (checkPrint < this.TextLength)
			{
				e.HasMorePages = true;
			}
			else
			{
				e.HasMorePages = false;
			}
		}

		private void _PrintDocument_BeginPrint(object sender, PrintEventArgs e)
		{
			checkPrint = 0;
		}

		/// <summary>
		/// Position just after the last match, kept between calls so repeated searches step forward
		/// through the text.
		/// </summary>
		private int SearchIndex;
		public void Search(string SearchText)
		{
			// A failed search leaves -1, which becomes 0 here, so the next call starts over.
			SearchIndex = SearchIndex >= 0 ? SearchIndex : 0;

			// Past the end the user is told and the position resets to 0; e.g. text "abcabc" and
			// "bc" match at 1 then 4, leaving the position at 3 then 6, and the third call lands
			// here.
			if (SearchIndex >= this.Text.Length)
			{
				MessageBox.Show("Reached Page End \nUnable to find Specified Text \"" + SearchText + "\"");
				SearchIndex = 0;
				return;
			}

			if (this.Text.Length > 0 && !string.IsNullOrEmpty(SearchText))
			{
				// Find selects the match, and focus is given first so the user sees it.
				this.Focus();
				SearchIndex = this.Find(SearchText, SearchIndex, RichTextBoxFinds.None);
				if (SearchIndex == -1)
				{
					MessageBox.Show("Reached Page End \nUnable to find Specified Text \"" + SearchText + "\"");
				}
				else
					SearchIndex += SearchText.Length;

			}
		}

		/// <summary>
		/// Lock makes the box read-only and tints it with the Info system colour; Unlock restores
		/// editing and the Window colour.
		/// </summary>
		public void Lock()
		{
			this.ReadOnly = true;
			this.BackColor = System.Drawing.SystemColors.Info;
		}

		public void Unlock()
		{
			this.ReadOnly = false;
			this.BackColor = System.Drawing.SystemColors.Window;
		}

	}
}
