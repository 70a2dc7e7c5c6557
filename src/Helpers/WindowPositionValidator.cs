/*
 * Moves a window back into view when its bounds lie wholly outside the virtual screen that spans
 * all monitors. In that case it resets both position and size.
 */
using System.Windows;

namespace Aufgaben.Helpers
{
    public static class WindowPositionValidator
    {
        public static void EnsureWindowIsVisible(Window window)
        {
            double virtualScreenLeft = SystemParameters.VirtualScreenLeft;
            double virtualScreenTop = SystemParameters.VirtualScreenTop;
            double virtualScreenWidth = SystemParameters.VirtualScreenWidth;
            double virtualScreenHeight = SystemParameters.VirtualScreenHeight;

            double windowRight = window.Left + window.Width;
            double windowBottom = window.Top + window.Height;

            // A window counts as off-screen only if it lies fully beyond one edge, so any overlap
            // leaves it alone. With a virtual screen from 0 to 1920, Left 1900 and Width 800
            // overlap and are kept, while Left 2000 is reset.
            bool isOutsideHorizontal = window.Left > virtualScreenLeft + virtualScreenWidth ||
                                        windowRight < virtualScreenLeft;

            bool isOutsideVertical = window.Top > virtualScreenTop + virtualScreenHeight ||
                                      windowBottom < virtualScreenTop;

            if (isOutsideHorizontal || isOutsideVertical)
            {
                // The fallback is 800 by 600, placed 100 units right of and below the virtual
                // screen's top-left corner.
                window.Left = virtualScreenLeft + 100;
                window.Top = virtualScreenTop + 100;
                window.Width = 800;
                window.Height = 600;
            }
        }
    }
}
