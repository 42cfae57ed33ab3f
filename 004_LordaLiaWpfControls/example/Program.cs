// LordaLia.Wpf.Controls example: one window whose buttons open the debug log and the message box.
using System;
using System.Windows;
using System.Windows.Controls;

namespace LordaLia.Wpf.Controls.Example
{
    /// <summary>
    /// Starts the application with one window of two buttons
    /// </summary>
    public static class Program
    {
        private static Window m_MainWindow;

        /// <summary>
        /// Null until the first line is written, and again after the user closes the log.
        /// </summary>
        private static WndDebugLog m_DebugLog;

        [STAThread]
        public static void Main()
        {
            Application app = new Application();

            Button btnDebugLog = new Button() { Content = "Debug log", Margin = new Thickness(10) };
            btnDebugLog.Click += (sender, e) => WriteDebugLine("Debug log opened at " + DateTime.Now.ToLongTimeString());

            Button btnMessageBox = new Button() { Content = "Message box", Margin = new Thickness(10) };
            btnMessageBox.Click += btnMessageBox_Click;

            StackPanel panel = new StackPanel();
            panel.Children.Add(btnDebugLog);
            panel.Children.Add(btnMessageBox);

            m_MainWindow = new Window() { Title = "LordaLia.Wpf.Controls example", Width = 300, Height = 150, Content = panel };
            app.Run(m_MainWindow);
        }

        private static void btnMessageBox_Click(object sender, RoutedEventArgs e)
        {
            MessageBoxResult result = CustomMessageBox.Show("Export the project to the SD card?", "Example", MessageBoxImage.Question,
                                                            "Yes", "Cancel", "No", m_MainWindow);
            WriteDebugLine("Message box answer: " + result);
        }

        /// <summary>
        /// Writes a line on the debug log, showing the log first if it is not open
        /// </summary>
        private static void WriteDebugLine(string text)
        {
            if (m_DebugLog == null)
            {
                // A closed window cannot be shown again, so a new log is made after a close.
                m_DebugLog = new WndDebugLog() { Title = "Debug log", Width = 400, Height = 250 };
                m_DebugLog.Closed += (sender, e) => m_DebugLog = null;
                m_DebugLog.Show(m_MainWindow);
            }
            m_DebugLog.WriteLine(text);
        }
    }
}
