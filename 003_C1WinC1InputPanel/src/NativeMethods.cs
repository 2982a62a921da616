/*
 * Collects the Win32 numbers and user32 entry points the library needs to work with native
 * windows. The message constants go in the msg argument of SendMessage or are matched against
 * incoming messages. GA_ROOT is the flag for GetAncestor, GWL_EXSTYLE is the index for
 * GetWindowLong, and WS_EX_TOOLWINDOW is a bit tested in the extended style that GetWindowLong
 * returns.
 */
using System;
using System.Runtime.InteropServices;

namespace C1.Win.C1InputPanel
{
	/// <summary>
	/// The Win32 messages, constants and user32 functions the library calls.
	/// </summary>
	internal static class NativeMethods
	{
		#region constants

		internal const int WM_SETFOCUS = 0x0007;
		internal const int WM_SETREDRAW = 0x000B;
		internal const int WM_NCACTIVATE = 0x0086;
		internal const int WM_NCHITTEST = 0x0084;
		internal const int WM_CONTEXTMENU = 0x007B;
		internal const int WM_MOUSEACTIVATE = 0x0021;
		internal const int WM_NCLBUTTONDOWN = 0x00A1;
		internal const int WM_KEYDOWN = 0x0100;
		internal const int WM_SYSCOMMAND = 0x0112;
		internal const int WM_LBUTTONDOWN = 0x0201;
		internal const int WM_RBUTTONDOWN = 0x0204;
		internal const int WM_CUT = 0x0300;
		internal const int WM_COPY = 0x0301;
		internal const int WM_PASTE = 0x0302;
		internal const int WM_CLEAR = 0x0303;
		/// <summary>
		/// An edit-control message: with the string overload of SendMessage, lParam carries the cue
		/// text, and a nonzero wParam keeps the cue shown while the box has focus.
		/// </summary>
		internal const int EM_SETCUEBANNER = 0x1501;

		/// <summary>
		/// These are replies, not messages: HTCLIENT answers WM_NCHITTEST, and MA_NOACTIVATE
		/// answers WM_MOUSEACTIVATE so that a click does not activate the window.
		/// </summary>
		internal const int HTCLIENT = 1;
		internal const int MA_NOACTIVATE = 3;
		internal const int VK_TAB = 0x09;
		internal const int GA_ROOT = 2;
		internal const int GWL_EXSTYLE = -20;
		internal const int WS_EX_TOOLWINDOW = 0x00000080;

		#endregion

		#region user32

		[DllImport("user32.dll", CharSet = CharSet.Auto)]
		internal static extern IntPtr SendMessage(IntPtr hWnd, int msg, IntPtr wParam, IntPtr lParam);

		/// <summary>
		/// Unicode marshaling is needed because the cue banner text must reach the control as
		/// UTF-16.
		/// </summary>
		[DllImport("user32.dll", CharSet = CharSet.Unicode)]
		internal static extern IntPtr SendMessage(IntPtr hWnd, int msg, IntPtr wParam, string lParam);

		[DllImport("user32.dll")]
		internal static extern IntPtr GetAncestor(IntPtr hWnd, int flags);

		[DllImport("user32.dll")]
		internal static extern IntPtr GetFocus();

		[DllImport("user32.dll")]
		internal static extern IntPtr GetParent(IntPtr hWnd);

		[DllImport("user32.dll")]
		internal static extern int GetWindowLong(IntPtr hWnd, int index);

		[DllImport("user32.dll")]
		[return: MarshalAs(UnmanagedType.Bool)]
		internal static extern bool IsChild(IntPtr hWndParent, IntPtr hWnd);

		[DllImport("user32.dll")]
		[return: MarshalAs(UnmanagedType.Bool)]
		internal static extern bool ReleaseCapture();

		[DllImport("user32.dll")]
		internal static extern IntPtr SetParent(IntPtr hWndChild, IntPtr hWndNewParent);

		[DllImport("user32.dll")]
		internal static extern IntPtr WindowFromPoint(C1.Util.Win32.POINT point);

		#endregion
	}
}
