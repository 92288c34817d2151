using System;
using System.Runtime.InteropServices;

namespace SerialReader
{
    /// <summary>
    /// The control settings (DCB) and event mask of an open Windows communications device, by its handle
    /// (kernel32 GetCommState / SetCommState / SetCommMask). Windows only.
    /// </summary>
    public class WinSerialStream : IDisposable
    {
        [StructLayout(LayoutKind.Sequential)]
        public struct DCB
        {
            public int dcb_length;
            public int baud_rate;
            public int flags;
            public short w_reserved;
            public short xon_lim;
            public short xoff_lim;
            public byte byte_size;
            public byte parity;
            public byte stop_bits;
            public byte xon_char;
            public byte xoff_char;
            public byte error_char;
            public byte eof_char;
            public byte evt_char;
            public short w_reserved1;
        }

        [DllImport("kernel32", SetLastError = true)]
        private static extern bool GetCommState(IntPtr handle, ref DCB dcb);

        [DllImport("kernel32", SetLastError = true)]
        private static extern bool SetCommState(IntPtr handle, ref DCB dcb);

        [DllImport("kernel32", SetLastError = true)]
        private static extern bool SetCommMask(IntPtr handle, int mask);

        private IntPtr handle;
        public DCB dcb;

        public WinSerialStream(int handle)
        {
            this.handle = new IntPtr(handle);
            dcb.dcb_length = Marshal.SizeOf(typeof(DCB));
        }

        /// <summary>Reads the device's settings into dcb.</summary>
        public void GetAttributes()
        {
            if (!GetCommState(handle, ref dcb)) throw new System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error());
        }

        /// <summary>Writes dcb to the device.</summary>
        public void SetAttributes()
        {
            if (!SetCommState(handle, ref dcb)) throw new System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error());
        }

        /// <summary>Sets the events the device reports (EV_* flags).</summary>
        public void SetMask(int mask)
        {
            if (!SetCommMask(handle, mask)) throw new System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error());
        }

        /// <summary>The handle belongs to the serial port that gave it; nothing is closed here.</summary>
        public void Dispose()
        {
            handle = IntPtr.Zero;
        }
    }
}
