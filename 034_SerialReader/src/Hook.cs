using System;
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows.Forms;
using JalreTia.Managers;

namespace SerialReader.Hook
{
    internal static class Platform
    {
        /// <summary>user32 is there: Windows.</summary>
        public static bool Windows
        {
            get { return Environment.OSVersion.Platform == PlatformID.Win32NT; }
        }

        /// <summary>Elsewhere nothing is typed: the program log says what was handed over.</summary>
        public static void NotTyped(string what)
        {
            Logger.RegisterMessage("SerialReader.Hook", "Not typed (typing into the active window needs Windows): " + what);
        }
    }

    /// <summary>
    /// System-wide keyboard events through a low-level keyboard hook of Windows (user32 SetWindowsHookEx,
    /// WH_KEYBOARD_LL): installed with the first handler, removed with the last. A handler that sets
    /// SuppressKeyPress (KeyDown) or Handled (KeyPress) swallows the key. Windows only: elsewhere no key is caught
    /// (the program log says so once).
    /// </summary>
    public static class HookManager
    {
        private const int WH_KEYBOARD_LL = 13;
        private const int WM_KEYDOWN = 0x100;
        private const int WM_SYSKEYDOWN = 0x104;

        [StructLayout(LayoutKind.Sequential)]
        private struct KeyboardHookStruct
        {
            public int VirtualKeyCode;
            public int ScanCode;
            public int Flags;
            public int Time;
            public IntPtr ExtraInfo;
        }

        private delegate IntPtr HookProc(int code, IntPtr wParam, IntPtr lParam);

        [DllImport("user32.dll", SetLastError = true)]
        private static extern IntPtr SetWindowsHookEx(int idHook, HookProc proc, IntPtr hMod, int threadId);

        [DllImport("user32.dll", SetLastError = true)]
        private static extern bool UnhookWindowsHookEx(IntPtr hook);

        [DllImport("user32.dll")]
        private static extern IntPtr CallNextHookEx(IntPtr hook, int code, IntPtr wParam, IntPtr lParam);

        [DllImport("user32.dll")]
        private static extern int ToAscii(int virtualKey, int scanCode, byte[] keyState, byte[] chars, int flags);

        [DllImport("user32.dll")]
        private static extern bool GetKeyboardState(byte[] keyState);

        [DllImport("kernel32.dll")]
        private static extern IntPtr GetModuleHandle(string name);

        private static IntPtr hook = IntPtr.Zero;
        private static bool told;
        private static HookProc proc;
        private static KeyPressEventHandler keyPress;
        private static KeyEventHandler keyDown;

        public static event KeyPressEventHandler KeyPress
        {
            add { Install(); keyPress += value; }
            remove { keyPress -= value; Uninstall(); }
        }

        public static event KeyEventHandler KeyDown
        {
            add { Install(); keyDown += value; }
            remove { keyDown -= value; Uninstall(); }
        }

        private static void Install()
        {
            if (hook != IntPtr.Zero) return;
            if (!Platform.Windows)
            {
                if (!told) Logger.RegisterMessage("SerialReader.Hook", "No key is caught (the system-wide keyboard hook needs Windows).");
                told = true;
                return;
            }
            proc = Callback;
            using (ProcessModule module = Process.GetCurrentProcess().MainModule)
                hook = SetWindowsHookEx(WH_KEYBOARD_LL, proc, GetModuleHandle(module.ModuleName), 0);
            if (hook == IntPtr.Zero) throw new System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error());
        }

        private static void Uninstall()
        {
            if (hook == IntPtr.Zero || keyPress != null || keyDown != null) return;
            UnhookWindowsHookEx(hook);
            hook = IntPtr.Zero;
        }

        private static IntPtr Callback(int code, IntPtr wParam, IntPtr lParam)
        {
            bool swallow = false;
            if (code >= 0 && ((int)wParam == WM_KEYDOWN || (int)wParam == WM_SYSKEYDOWN))
            {
                KeyboardHookStruct data = (KeyboardHookStruct)Marshal.PtrToStructure(lParam, typeof(KeyboardHookStruct));
                KeyEventArgs down = new KeyEventArgs((Keys)data.VirtualKeyCode | Control.ModifierKeys);
                if (keyDown != null) keyDown(null, down);
                swallow = down.SuppressKeyPress || down.Handled;
                byte[] state = new byte[256];
                byte[] chars = new byte[2];
                if (keyPress != null && GetKeyboardState(state) && ToAscii(data.VirtualKeyCode, data.ScanCode, state, chars, data.Flags) == 1)
                {
                    KeyPressEventArgs press = new KeyPressEventArgs((char)chars[0]);
                    keyPress(null, press);
                    swallow |= press.Handled;
                }
            }
            return swallow ? new IntPtr(1) : CallNextHookEx(hook, code, wParam, lParam);
        }
    }

    /// <summary>
    /// Key presses sent to the window that has the keyboard (user32 keybd_event: key down, key up). Windows only:
    /// elsewhere the key is written to the program log, not typed.
    /// </summary>
    public class KeyboardInput
    {
        private const int KEYEVENTF_KEYUP = 0x2;

        [DllImport("user32.dll")]
        private static extern void keybd_event(byte virtualKey, byte scanCode, int flags, UIntPtr extraInfo);

        public void PressKey(Keys key)
        {
            if (!Platform.Windows) { Platform.NotTyped("key " + key); return; }
            PressKey((byte)(key & Keys.KeyCode));
        }

        public void PressKey(byte virtualKey)
        {
            if (!Platform.Windows) { Platform.NotTyped("key " + (Keys)virtualKey); return; }
            keybd_event(virtualKey, 0, 0, UIntPtr.Zero);
            keybd_event(virtualKey, 0, KEYEVENTF_KEYUP, UIntPtr.Zero);
        }
    }

    /// <summary>
    /// Text typed into the control that has the focus in the foreground window (user32: the focus of the foreground
    /// window's thread, one WM_CHAR a character). Windows only: elsewhere the text is written to the program log,
    /// not typed.
    /// </summary>
    public static class ActiveWindowTextManager
    {
        private const int WM_CHAR = 0x102;

        [StructLayout(LayoutKind.Sequential)]
        private struct GuiThreadInfo
        {
            public int Size;
            public int Flags;
            public IntPtr Active;
            public IntPtr Focus;
            public IntPtr Capture;
            public IntPtr MenuOwner;
            public IntPtr MoveSize;
            public IntPtr Caret;
            public int Left, Top, Right, Bottom;
        }

        [DllImport("user32.dll")]
        private static extern IntPtr GetForegroundWindow();

        [DllImport("user32.dll")]
        private static extern int GetWindowThreadProcessId(IntPtr window, IntPtr processId);

        [DllImport("user32.dll")]
        private static extern bool GetGUIThreadInfo(int threadId, ref GuiThreadInfo info);

        [DllImport("user32.dll", CharSet = CharSet.Unicode)]
        private static extern IntPtr SendMessage(IntPtr window, int message, IntPtr wParam, IntPtr lParam);

        public static void SetText(string text)
        {
            if (!Platform.Windows) { Platform.NotTyped("text " + text); return; }
            IntPtr window = GetForegroundWindow();
            GuiThreadInfo info = new GuiThreadInfo();
            info.Size = Marshal.SizeOf(typeof(GuiThreadInfo));
            if (GetGUIThreadInfo(GetWindowThreadProcessId(window, IntPtr.Zero), ref info) && info.Focus != IntPtr.Zero)
                window = info.Focus;
            foreach (char c in text)
                SendMessage(window, WM_CHAR, new IntPtr(c), IntPtr.Zero);
        }
    }
}
