/*
 * Shows a semi-transparent preview window without a taskbar entry. It displays a System.Drawing
 * bitmap converted into a WPF image, and its size is fixed at 320 pixels on one side, with the
 * other side following the given aspect ratio. Mouse activity goes out through events: moving with
 * the left button held raises MouseMoveAt with the offset from the press point, and moving without
 * it raises MouseMoveAndLButtonDownAt with the raw position. Visibility changes and closing both
 * raise VisibleChanged.
 */
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Imaging;

namespace LordaLia.Wpf.Controls
{
  /// <summary>
  /// Interaction logic for WndPreviewImage.xaml
  /// </summary>
  public partial class WndPreviewImage : Window
  {
    public delegate void MouseMoveAndLButtonDownAtDelegate(double x, double y);
    public delegate void MouseMoveAtDelegate(double x_offset, double y_offset);
    public delegate void VisibleChangedDelegate(object sender, System.EventArgs e);

    public event MouseMoveAndLButtonDownAtDelegate MouseMoveAndLButtonDownAt;
    public event MouseMoveAtDelegate MouseMoveAt;
    public event VisibleChangedDelegate VisibleChanged;

    /// <summary>
    /// Computed once in the constructor and copied into the window's Width and Height.
    /// </summary>
    private int m_nWidth;
    private int m_nHeight;

    /// <summary>
    /// Recorded on every mouse press and subtracted from later positions to give the drag offset.
    /// </summary>
    private Point m_MouseOffset;

    /// <summary>
    /// Sets the parent form of the window.
    /// </summary>
    /// <param name="wnd">Owner window</param>
    public void SetFormParent(Window wnd)
    {
      this.Owner = wnd;
    }

    public int ImageWidth
    {
      get
      {
        return m_nWidth;
      }
    }

    public int ImageHeight
    {
      get
      {
        return m_nHeight;
      }
    }

        /// <summary>
        /// Setting of the image on the background of the window.
        /// </summary>
        public System.Drawing.Bitmap BackgroundImage          
        {
            get
            {
                // Reading always gives null; the image is kept only in imgPreview.Source.
                return null;
            }
            set
            {
                using (MemoryStream memory = new MemoryStream())
                {
                    // The bitmap is encoded as PNG in memory and decoded by BitmapImage; OnLoad
                    // reads the whole stream during EndInit, so the stream can be disposed when
                    // the using block ends.
                    value.Save(memory, System.Drawing.Imaging.ImageFormat.Png);
                    memory.Position = 0;
                    var bitmapImage = new BitmapImage();
                    bitmapImage.BeginInit();
                    bitmapImage.StreamSource = memory;
                    bitmapImage.CacheOption = BitmapCacheOption.OnLoad;
                    bitmapImage.EndInit();
                    imgPreview.Source = bitmapImage;
                }
            } 
        }

        public string DebugText
    {
      get
      {
        return txbDebug.Text;
      }
      set
      {
        this.txbDebug.Text = value;
      }
    }

    public Brush DebugTextColor
    {
      get
      {
        return txbDebug.Foreground;
      }
      set
      {
        this.txbDebug.Foreground = value;
      }
    }

    public WndPreviewImage(double width, double height)
      : this(width, height, false)
    { 
    }

    /// <summary>
    /// Example: 1920 x 1080 unrotated gives 320 x (int)(0.5 + 180) = 180; rotated gives height 320
    /// and width (int)(0.5 + 320 / 0.5625) = 569. Adding 0.5 rounds to the nearest pixel.
    /// </summary>
    public WndPreviewImage(double width, double height, bool rotated90)
    {
      InitializeComponent();

      ShowInTaskbar = false;

      if (!rotated90)
      {
        double aspectRatio = width / height;

        m_nWidth = 320;
        m_nHeight = (int)(0.5 + (m_nWidth / aspectRatio));
      }
      else
      {
        double aspectRatio = height / width;

        m_nHeight = 320;
        m_nWidth = (int)(0.5 + (m_nHeight / aspectRatio));
      }

      // CenterOwner relies on an owner, which SetFormParent sets.
      WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner;
      this.Width = (double)m_nWidth;
      this.Height = (double)m_nHeight;
      this.Opacity = 0.7;
    }

    private void Window_MouseDown(object sender, System.Windows.Input.MouseButtonEventArgs e)
    {
      m_MouseOffset = e.GetPosition(this);
    }

    private void Window_MouseEnter(object sender, System.Windows.Input.MouseEventArgs e)
    {
      this.Cursor = System.Windows.Input.Cursors.SizeAll;
    }

    private void Window_MouseMove(object sender, System.Windows.Input.MouseEventArgs e)
    {
      Point mousePos = e.GetPosition(this);

      // The catch also absorbs the exception raised when no handler is subscribed to MouseMoveAt.
      if (e.LeftButton == System.Windows.Input.MouseButtonState.Pressed)
      {
        try
        {
          MouseMoveAt(mousePos.X - m_MouseOffset.X, mousePos.Y - m_MouseOffset.Y);
        }
        catch 
        { 
          // This can happen if someone is doing something bad with main window eg. making it minimized
          // or simply closing. When we try to move the main form it will throw an invalid operation
          // exception
        }
      }
      else
      {
        try
        {
          MouseMoveAndLButtonDownAt(mousePos.X, mousePos.Y);
        }
        catch
        {
          // See above comments.
        }
      }
    }

    private void Window_MouseLeave(object sender, System.Windows.Input.MouseEventArgs e)
    {
      this.Cursor = System.Windows.Input.Cursors.AppStarting;
    }

    public void HideSlow()
    {
      // The opacity is read before Hide and written back after it, so a later Show starts at the
      // same opacity.
      double opacity = this.Opacity;
      this.Hide();
      this.Opacity = opacity;
    }

    private void Window_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
    {
      // Passes EventArgs.Empty, so handlers must read IsVisible themselves.
      if (VisibleChanged != null)
        VisibleChanged(sender, System.EventArgs.Empty);
    }

    private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
    {
      // Passes the CancelEventArgs, so a handler can set Cancel and keep the window open.
      if (VisibleChanged != null)
        VisibleChanged(sender, e);
    }
  }
}
