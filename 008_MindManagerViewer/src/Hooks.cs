using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace MindManagerViewer
{
    /// <summary>
    /// The key a keyboard hook saw.
    /// </summary>
    public class KeyBoardInfo
    {
        public int vkCode;
    }

    public class HookEventArgs : EventArgs
    {
        public HookEventArgs(Keys modifiers)
        {
            Modifiers = modifiers;
        }

        public Keys Modifiers { get; }
    }

    /// <summary>
    /// A Win32 keyboard hook on one thread (WH_KEYBOARD). It turns key presses into events; a
    /// handler that returns true takes the key, so the host does not see it. Only on Windows.
    /// </summary>
    public class Hooks
    {
        public delegate bool HookEventHandler(HookEventArgs hookArgs, KeyBoardInfo keyBoardInfo);
        public delegate bool BrowserKeyPassThroughtEventHandler(string keys);

        /// <summary>Enter.</summary>
        public event HookEventHandler EnterEvent;
        /// <summary>Ctrl+Shift+V, which shows or hides the viewer.</summary>
        public event HookEventHandler ViewerEvent;
        /// <summary>Ctrl+V.</summary>
        public event HookEventHandler PasteEvent;
        /// <summary>Ctrl+C.</summary>
        public event HookEventHandler CopyEvent;
        /// <summary>Ctrl+X.</summary>
        public event HookEventHandler CutEvent;
        /// <summary>Ctrl+Z.</summary>
        public event HookEventHandler UndoEvent;
        /// <summary>Keys the browser needs, in SendKeys form.</summary>
        public event BrowserKeyPassThroughtEventHandler BrowserKeyEvent;

        private const int WH_KEYBOARD = 2;
        private delegate IntPtr HookProc(int code, IntPtr wParam, IntPtr lParam);

        [DllImport("user32.dll")]
        private static extern IntPtr SetWindowsHookEx(int idHook, HookProc lpfn, IntPtr hMod, int dwThreadId);

        [DllImport("user32.dll")]
        private static extern bool UnhookWindowsHookEx(IntPtr hhk);

        [DllImport("user32.dll")]
        private static extern IntPtr CallNextHookEx(IntPtr hhk, int nCode, IntPtr wParam, IntPtr lParam);

        private IntPtr _hook = IntPtr.Zero;
        // Kept in a field so the collector does not take the delegate while Windows calls it.
        private HookProc _proc;

        public void Start(int threadId)
        {
            if (_hook != IntPtr.Zero || Environment.OSVersion.Platform != PlatformID.Win32NT)
                return;
            _proc = KeyboardProc;
            _hook = SetWindowsHookEx(WH_KEYBOARD, _proc, IntPtr.Zero, threadId);
        }

        public void Stop()
        {
            if (_hook != IntPtr.Zero)
            {
                UnhookWindowsHookEx(_hook);
                _hook = IntPtr.Zero;
            }
        }

        private IntPtr KeyboardProc(int code, IntPtr wParam, IntPtr lParam)
        {
            // Bit 31 of lParam is set when the key goes up; only key presses are handled.
            bool keyDown = (lParam.ToInt64() & 0x80000000) == 0;
            if (code >= 0 && keyDown && OnKey(wParam.ToInt32(), Control.ModifierKeys))
                return (IntPtr)1;
            return CallNextHookEx(_hook, code, wParam, lParam);
        }

        private bool OnKey(int vkCode, Keys modifiers)
        {
            HookEventArgs args = new HookEventArgs(modifiers);
            KeyBoardInfo info = new KeyBoardInfo { vkCode = vkCode };
            Keys key = (Keys)vkCode;
            if (modifiers == Keys.None && key == Keys.Enter)
                return EnterEvent?.Invoke(args, info) ?? false;
            if (modifiers == (Keys.Control | Keys.Shift) && key == Keys.V)
                return ViewerEvent?.Invoke(args, info) ?? false;
            if (modifiers == Keys.Control)
            {
                switch (key)
                {
                    case Keys.V: return PasteEvent?.Invoke(args, info) ?? false;
                    case Keys.C: return CopyEvent?.Invoke(args, info) ?? false;
                    case Keys.X: return CutEvent?.Invoke(args, info) ?? false;
                    case Keys.Z: return UndoEvent?.Invoke(args, info) ?? false;
                    case Keys.A: return BrowserKeyEvent?.Invoke("^a") ?? false;
                }
            }
            if (modifiers == Keys.None)
            {
                switch (key)
                {
                    case Keys.Back: return BrowserKeyEvent?.Invoke("{BACKSPACE}") ?? false;
                    case Keys.Delete: return BrowserKeyEvent?.Invoke("{DELETE}") ?? false;
                    case Keys.Tab: return BrowserKeyEvent?.Invoke("{TAB}") ?? false;
                    case Keys.F5: return BrowserKeyEvent?.Invoke("{F5}") ?? false;
                }
            }
            return false;
        }
    }
}
