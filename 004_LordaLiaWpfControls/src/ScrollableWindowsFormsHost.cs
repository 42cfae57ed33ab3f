using System;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Forms.Integration;
using System.Windows.Media;

namespace LordaLia.Wpf.Controls
{
    /// <summary>
    /// A WindowsFormsHost that can sit in a ScrollViewer: its window is clipped to the part of
    /// the viewport it covers, so it does not paint over the controls around the ScrollViewer.
    /// </summary>
    public class ScrollableWindowsFormsHost : WindowsFormsHost
    {
        [DllImport("gdi32.dll")]
        private static extern IntPtr CreateRectRgn(int left, int top, int right, int bottom);

        [DllImport("user32.dll")]
        private static extern int SetWindowRgn(IntPtr hWnd, IntPtr hRgn, bool bRedraw);

        protected override void OnWindowPositionChanged(Rect rcBoundingBox)
        {
            base.OnWindowPositionChanged(rcBoundingBox);

            ScrollViewer scrollViewer = null;
            DependencyObject parent = VisualTreeHelper.GetParent(this);
            while (parent != null && scrollViewer == null)
            {
                scrollViewer = parent as ScrollViewer;
                parent = VisualTreeHelper.GetParent(parent);
            }
            if (scrollViewer == null || this.Handle == IntPtr.Zero)
                return;

            // The viewport in this host's coordinates, cut to the host's own area.
            Rect visible = scrollViewer.TransformToDescendant(this).TransformBounds(new Rect(0, 0, scrollViewer.ViewportWidth, scrollViewer.ViewportHeight));
            visible.Intersect(new Rect(0, 0, this.ActualWidth, this.ActualHeight));
            if (visible.IsEmpty)
                visible = new Rect(0, 0, 0, 0);

            PresentationSource source = PresentationSource.FromVisual(this);
            if (source != null)
            {
                Matrix toDevice = source.CompositionTarget.TransformToDevice;
                visible.Transform(toDevice);
            }

            SetWindowRgn(this.Handle, CreateRectRgn((int)visible.Left, (int)visible.Top, (int)Math.Ceiling(visible.Right), (int)Math.Ceiling(visible.Bottom)), true);
        }
    }
}
