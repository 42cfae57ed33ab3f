using System;
using System.Windows;

namespace TFTDisplayEditor_7_inches
{
    /// <summary>
    /// Asks the new name of a field. Name is the field's name shown for editing (it hides the
    /// element name of the window); RenameInAllScreens tells whether the other screen's same field
    /// takes it too.
    /// </summary>
    public partial class WndDefineRectName : Window
    {
        public WndDefineRectName()
        {
            InitializeComponent();
        }

        public new string Name
        {
            get { return txtName.Text; }
            set { txtName.Text = value; }
        }

        public bool RenameInAllScreens
        {
            get { return chkRenameInAllScreens.IsChecked == true; }
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            Title = Global.Strings("RENAMEFIELD");
            btnOk.Content = Global.Strings("OK");
            btnCancel.Content = Global.Strings("CANCEL");

            txtName.SelectAll();
            txtName.Focus();
        }

        private void btnOk_Click(object sender, RoutedEventArgs e)
        {
            // A blank name is refused; the window stays open.
            if (txtName.Text.Trim() == "")
            {
                MessageBox.Show(Global.Strings("InvalidName"), Global.AppTitle, MessageBoxButton.OK, MessageBoxImage.Warning);
                return;
            }
            DialogResult = true;
        }
    }
}
