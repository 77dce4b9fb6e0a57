using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace OfficeLinkPPT
{
    /// <summary>
    /// A keyboard hook on this thread. Each key going down raises KeyDown with Ctrl, Shift and Alt
    /// as GetKeyState reports them; a key whose KeyDown was handled is swallowed.
    /// </summary>
    class KeyboardHook
    {
        delegate IntPtr HookProc(int nCode, IntPtr wParam, IntPtr lParam);

        [DllImport("user32.dll")]
        static extern IntPtr SetWindowsHookEx(int idHook, HookProc lpfn, IntPtr hMod, int dwThreadId);
        [DllImport("user32.dll")]
        static extern IntPtr CallNextHookEx(IntPtr hhk, int nCode, IntPtr wParam, IntPtr lParam);
        [DllImport("user32.dll")]
        static extern bool UnhookWindowsHookEx(IntPtr hhk);
        [DllImport("user32.dll")]
        static extern short GetKeyState(int nVirtKey);

        const int WH_KEYBOARD = 2;

        // Kept in a field, so the delegate that user32 calls lives as long as the hook.
        readonly HookProc proc;
        readonly IntPtr hook;

        public event KeyEventHandler KeyDown;

        public KeyboardHook()
        {
            proc = new HookProc(HookCallback);
            hook = SetWindowsHookEx(WH_KEYBOARD, proc, IntPtr.Zero, AppDomain.GetCurrentThreadId());
        }

        ~KeyboardHook()
        {
            UnhookWindowsHookEx(hook);
        }

        IntPtr HookCallback(int nCode, IntPtr wParam, IntPtr lParam)
        {
            // Bit 31 of lParam is set while the key goes up.
            if (nCode >= 0 && ((long)lParam & 0x80000000) == 0 && KeyDown != null)
            {
                Keys key = (Keys)(int)wParam;
                if (GetKeyState((int)Keys.ControlKey) < 0) key |= Keys.Control;
                if (GetKeyState((int)Keys.ShiftKey) < 0) key |= Keys.Shift;
                if (GetKeyState((int)Keys.Menu) < 0) key |= Keys.Alt;
                KeyEventArgs e = new KeyEventArgs(key);
                KeyDown(this, e);
                if (e.Handled) return (IntPtr)1;
            }
            return CallNextHookEx(hook, nCode, wParam, lParam);
        }
    }
}
