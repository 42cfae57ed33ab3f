using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;
using LordaLia.Forms;

namespace LordaLia.Wpf.Controls
{
    /// <summary>
    /// Shows log lines in a TextBox and progress in a ProgressBar and a TextBlock; all three must
    /// be set before Init or any Log call.
    /// </summary>
    public class TextLogger : ITextLogger
    {
        private TextBox m_LogTextBox = null;
        private ProgressBar m_LogProgressBar = null;
        private TextBlock m_LogStatusLabel = null;

        private string m_LogText = "";

        public void SetLogTextBox(TextBox logTextBox)
        {
            m_LogTextBox = logTextBox;
        }

        public void SetLogProgressBar(ProgressBar logProgressBar)
        {
            m_LogProgressBar = logProgressBar;
        }

        public void SetLogStatusLabel(TextBlock logStatusLabel)
        {
            m_LogStatusLabel = logStatusLabel;
        }

        public void Init(int nExportedItems)
        {
            m_LogProgressBar.Minimum = 0;
            m_LogProgressBar.Maximum = nExportedItems;
            m_LogProgressBar.Value = 0;
            m_LogProgressBar.Visibility = Visibility.Visible;
            m_LogStatusLabel.Text = "";
            m_LogText = "";
            m_LogTextBox.Text = "";
            m_LogTextBox.Refresh();
            DoEvents();
        }

        public void EndLog()
        {
            m_LogProgressBar.Visibility = Visibility.Collapsed;
            m_LogStatusLabel.Text = "";
        }

        public void Log(string logText, int logProgress, bool Finalize = false)
        {
            m_LogText += logText + Environment.NewLine;
            // The whole text is rewritten only once 256 or more characters are pending, or on
            // Finalize.
            if ((m_LogText.Length - m_LogTextBox.Text.Length) >= 256 || Finalize)
            {
                m_LogTextBox.Text = m_LogText;
                m_LogTextBox.ScrollToEnd();
                m_LogTextBox.Refresh();
            }
            m_LogProgressBar.Value = logProgress;
            DoEvents();
        }

        public void Log(string logText)
        {
            // This overload turns "/" into "\" and always rewrites the text box.
            m_LogText += logText.Replace('/', '\\') + Environment.NewLine;
            m_LogTextBox.Text = m_LogText;
            m_LogTextBox.ScrollToEnd();
            m_LogTextBox.Refresh();
            DoEvents();
        }

        public void IncrementProgress(int Increment = 1)
        {
            // Reaching Maximum clamps the value and leaves the status label unchanged.
            if ((m_LogProgressBar.Value + Increment) >= m_LogProgressBar.Maximum)
            {
                m_LogProgressBar.Value = m_LogProgressBar.Maximum;
                DoEvents();
            }
            else
            {
                m_LogProgressBar.Value += Increment;
                // For example, 30 of 120 shows "25%".
                m_LogStatusLabel.Text = string.Format("{0}%", Convert.ToInt32(m_LogProgressBar.Value / m_LogProgressBar.Maximum * 100));
                DoEvents();
            }
        }

        public void Clr()
        {
            m_LogText = "";
            m_LogTextBox.Text = m_LogText;
            m_LogTextBox.Refresh();
            DoEvents();
        }

        /// <summary>
        /// Lets the window repaint and other events run during long work on the UI thread.
        /// </summary>
        private void DoEvents()
        {
            Dispatcher.CurrentDispatcher.Invoke(DispatcherPriority.Background, new Action(delegate { }));
        }
    }
}
