using System;
using System.Runtime.InteropServices;

namespace Mitavan.Lib.Credentials.Legacy
{
    /// <summary>
    /// Process-wide role flags of the legacy sign-in, set by Login.VerifyUserNamePassword from the
    /// process name, and the call that keeps its dialogs on top.
    /// </summary>
    public static class Globals
    {
        public static bool isServer;
        public static bool isSetup;

        public static readonly IntPtr HWND_TOPMOST = new IntPtr(-1);
        public const uint SWP_NOSIZE = 0x0001;

        [DllImport("user32.dll")]
        public static extern bool SetWindowPos(IntPtr hWnd, IntPtr hWndInsertAfter, int X, int Y, int cx, int cy, uint uFlags);
    }
}
