using System;
using System.Windows;
using System.Windows.Threading;

namespace LordaLia.Wpf.Controls
{
    public static class Utilities
    {
        private static Action EmptyDelegate = delegate { };

        /// <summary>
        /// Redraws the element now, while the UI thread is still busy.
        /// </summary>
        public static void Refresh(this UIElement uiElement)
        {
            uiElement.Dispatcher.Invoke(DispatcherPriority.Render, EmptyDelegate);
        }

        /// <summary>
        /// Starts a timer that calls tick every interval milliseconds until it is stopped.
        /// </summary>
        public static DispatcherTimer StartDispatcherTimer(int interval, EventHandler tick)
        {
            DispatcherTimer timer = new DispatcherTimer();
            timer.Interval = TimeSpan.FromMilliseconds(interval);
            timer.Tick += tick;
            timer.Start();
            return timer;
        }
    }
}
