/*
 * Shows a modal message box with caller-supplied captions and reports which button was pressed.
 * The static Show builds a window and calls _Show, which fills the text, blocks in ShowDialog and
 * returns what the click handlers stored. OK maps to Yes, Cancel to Cancel and the other button to
 * No.
 */
using System.Windows;
using System.Windows.Controls;
using LordaLia.Wpf.Controls.Localization;

namespace LordaLia.Wpf.Controls
{
    /// <summary>
    /// A simple messagebox
    /// </summary>
    public partial class CustomMessageBox : Window
    {
        /// <summary>
        /// Stays MessageBoxResult.None, the enum default, if the dialog closes without a button
        /// click, such as from the title bar.
        /// </summary>
        private MessageBoxResult m_Result;

        /// <summary>
        /// Constructor
        /// </summary>
        public CustomMessageBox()
        {
            this.InitializeComponent();         
        }

        /// <summary>
        /// Creates a messagebox and shows it
        /// </summary>
        public static MessageBoxResult Show(string message,  string title, MessageBoxImage image, string okCaption, string cancelCaption, string otherCaption, Window owner) 
        {
            // Each call builds a new window, because a closed WPF window cannot be shown again.
            return (new CustomMessageBox())
                    ._Show(message, title, image, okCaption, cancelCaption, otherCaption, owner);
        }

        /// <summary>
        /// Shows the messagebox as a dialog and returns the chosen button
        /// </summary>
        public MessageBoxResult _Show(string message, string title, MessageBoxImage image, string okCaption, string cancelCaption, string otherCaption, Window owner)
        {
            this.Title = title;
            this.txbMessage.Text = message;
            this.btnOk.Content = okCaption;
            this.btnCancel.Content = cancelCaption;

            // A null caption keeps the button content set in the markup.
            if (otherCaption != null) 
                btnOther.Content = otherCaption;
           
            this.ShowInTaskbar = false;
            this.Owner = owner;

            this.WindowStartupLocation = WindowStartupLocation.CenterOwner;
            // Blocks until a handler sets DialogResult, which closes the window.
            this.ShowDialog();

            return m_Result;
        }

        private void btnOk_Click(object sender, RoutedEventArgs e)
        {
            // Stored before DialogResult is set, because that assignment closes the dialog and
            // _Show then returns m_Result.
            m_Result = MessageBoxResult.Yes;
            this.DialogResult = true;
        }

        private void btnCancel_Click(object sender, RoutedEventArgs e)
        {
            m_Result = MessageBoxResult.Cancel;
            this.DialogResult = false;
        }

        private void btnOther_Click(object sender, RoutedEventArgs e)
        {
            m_Result = MessageBoxResult.No;
            this.DialogResult = false;
        }

    }
}
