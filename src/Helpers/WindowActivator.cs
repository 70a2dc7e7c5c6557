/*
 * Draws the user's attention to a WPF window in two ways. BringToFront shows, restores and
 * activates the window. FlashTaskbar calls the Win32 FlashWindowEx through P/Invoke to flash its
 * caption and taskbar button.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Interop;

namespace Aufgaben.Helpers
{
    public static class WindowActivator
    {
        // Flash flags
        private const uint FLASHW_ALL = 0x00000003;
        /// <summary>
        /// Combined with FLASHW_ALL, this flag keeps the window flashing until it comes to the
        /// foreground.
        /// </summary>
        private const uint FLASHW_TIMERNOFG = 0x0000000C;

        /// <summary>
        /// Sequential layout keeps the fields in the order of the native FLASHWINFO struct, which
        /// FlashWindowEx reads by reference.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        private struct FLASHWINFO
        {
            public uint cbSize;
            public IntPtr hwnd;
            public uint dwFlags;
            public uint uCount;
            public uint dwTimeout;
        }

        [DllImport("user32.dll")]
        private static extern bool FlashWindowEx(ref FLASHWINFO pwfi);

        public static void BringToFront(Window window)
        {
            // Showing comes first because a hidden window cannot be activated. Restoring a
            // minimized window before Activate brings it back at its normal size.
            if (!window.IsVisible)
            {
                window.Show();
            }

            if (window.WindowState == WindowState.Minimized)
            {
                window.WindowState = WindowState.Normal;
            }

            window.Activate();
            window.Topmost = true;   // towards the front of all windows
            window.Topmost = false;  // but not keep it permanently above other windows
            window.Focus();
        }

        public static void FlashTaskbar(Window window)
        {
            IntPtr handle = new WindowInteropHelper(window).Handle;
            // A zero handle means no native window has been created yet, so there is nothing to
            // flash.
            if (handle == IntPtr.Zero)
            {
                return;
            }

            // cbSize must hold the marshalled struct size for FlashWindowEx to accept the struct.
            FLASHWINFO info = new FLASHWINFO
            {
                cbSize = (uint)Marshal.SizeOf(typeof(FLASHWINFO)),
                hwnd = handle,
                dwFlags = FLASHW_ALL | FLASHW_TIMERNOFG,
                uCount = uint.MaxValue,  // flash until the window becomes active
                dwTimeout = 0            // use the default cursor blink rate
            };

            FlashWindowEx(ref info);
        }
    }
}
