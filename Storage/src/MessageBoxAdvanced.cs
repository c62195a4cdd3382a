/*
 * A message box taking Win32 MessageBox flags and returning the Win32 result ID. The button,
 * icon and default-button bits have the same values as WinForms' MessageBoxButtons,
 * MessageBoxIcon and MessageBoxDefaultButton, and the Win32 IDs equal DialogResult's values
 * (IDYES = DialogResult.Yes = 6). MB_TOPMOST and the owner window have no WinForms counterpart:
 * the box is modal over the active window.
 */
using System.Windows.Forms;

namespace Tools
{
	public static class MessageBoxAdvanced
	{
		public static int Show(int hWnd, string text, string caption, int flags)
		{
			return (int)MessageBox.Show(text, caption, (MessageBoxButtons)(flags & 0xF),
				(MessageBoxIcon)(flags & 0xF0), (MessageBoxDefaultButton)(flags & 0xF00));
		}
	}
}
