using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Imaging;

namespace LordaLia.Wpf.Controls
{
    /// <summary>
    /// Tree item header showing an image of this library followed by a text
    /// </summary>
    public class TreeViewImageItem : StackPanel
    {
        private System.Windows.Controls.Image m_Image = new System.Windows.Controls.Image();
        private TextBlock m_Description = new TextBlock();
        private string m_ImagePath;

        /// <param name="description">Text shown beside the image</param>
        /// <param name="imagePath">Image path inside this library, e.g. "Images/Folder_Closed.png"</param>
        public TreeViewImageItem(string description, string imagePath)
        {
            this.Orientation = Orientation.Horizontal;
            m_Image.Width = 16;
            m_Image.Height = 16;
            m_Image.Margin = new Thickness(0, 0, 4, 0);
            m_Description.Text = description;
            this.Children.Add(m_Image);
            this.Children.Add(m_Description);
            this.Image = imagePath;
        }

        /// <summary>
        /// Image path inside this library. Setting it shows the new image.
        /// </summary>
        public string Image
        {
            get { return m_ImagePath; }
            set
            {
                m_ImagePath = value;
                m_Image.Source = new BitmapImage(new Uri(string.Format("pack://application:,,,/LordaLia.Wpf.Controls;component/{0}", value), UriKind.Absolute));
            }
        }

        public string Description
        {
            get { return m_Description.Text; }
        }
    }
}
