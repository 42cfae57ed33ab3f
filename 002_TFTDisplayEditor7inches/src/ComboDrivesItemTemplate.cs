using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Imaging;

namespace TFTDisplayEditor_7_inches
{
    /// <summary>
    /// An item of the export drive combo: the drive's icon followed by its description, e.g.
    /// "USB DISK (E:\)".
    /// </summary>
    public class ComboDrivesItemTemplate : StackPanel
    {
        public enum DriveIconType
        {
            Floppy,
            Removable,
            System,
            Fixed
        }

        private System.Windows.Controls.Image m_Image = new System.Windows.Controls.Image();
        private TextBlock m_Description = new TextBlock();

        /// <param name="imagePath">Relative URI of the icon, e.g. "Images/smartmed.png"</param>
        /// <param name="text">Description of the drive, ending with its root in brackets</param>
        public ComboDrivesItemTemplate(string imagePath, string text, DriveIconType driveType)
        {
            this.Orientation = Orientation.Horizontal;
            m_Image.Width = 16;
            m_Image.Height = 16;
            m_Image.Margin = new Thickness(0, 0, 4, 0);
            m_Image.Source = new BitmapImage(new Uri(imagePath, UriKind.Relative));
            m_Description.Text = text;
            this.Children.Add(m_Image);
            this.Children.Add(m_Description);
            DriveType = driveType;
        }

        public string Description
        {
            get { return m_Description.Text; }
        }

        public DriveIconType DriveType { get; private set; }
    }
}
