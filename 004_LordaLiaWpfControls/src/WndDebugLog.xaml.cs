using System;
using System.Windows;
using System.Windows.Controls;
using System.Text;
using LordaLia.Wpf.Controls.Localization;

namespace LordaLia.Wpf.Controls
{
    /// <summary>
    /// Window for viewing the Debug log
    /// </summary>
    public partial class WndDebugLog : Window
    {
        /// <summary>
        /// Constructor. Initializes elements
        /// </summary>
        public WndDebugLog()
        {
            this.InitializeComponent();       
        }

        /// <summary>
        /// Show the Debug Log
        /// </summary>
        /// <param name="owner">Owner window</param>
        public void Show(Window owner)
        {            
            // Assigning Owner can throw, e.g. when owner is this window; the log is then shown
            // without an owner.
            try
            {
                this.Owner = owner;
            }
            catch(Exception e)
            {
                System.Diagnostics.Debug.WriteLine(e.Message);
            }
            this.Show();
        }

        /// <summary>
        /// Write a line on the Debug Log
        /// </summary>
        /// <param name="text">String to write</param>
        public void WriteLine(string text)
        {
            // Copies the whole log on every call, so the cost grows with the log's length. Must
            // run on the window's UI thread.
            StringBuilder sb = new StringBuilder(this.txtLogText.Text);
            sb.Append(text);
            sb.Append("\n");
            this.txtLogText.Text = sb.ToString();
          
            // Keeps the newest line in view.
            this.txtLogText.ScrollToEnd();
        }
    }
}
