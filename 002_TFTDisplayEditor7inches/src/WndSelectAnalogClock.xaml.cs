/*
 * A WPF dialog lets the user pick an analog clock face style from a list and returns its name; it
 * also adds and deletes custom styles, each kept as a folder under the custom styles path.
 * ShowDialog(IEnumerable) wraps the given items in an observable collection bound to the list, so
 * adding or removing an item updates the list at once. Adding a style switches the window into an
 * edit mode seeded with the default black images. The two image controls carry their source file
 * paths in Tag: the browse handlers replace them and the confirm handler reads them to write
 * resized PNGs. Confirm or cancel then restores the normal mode.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Drawing;
using System.Linq;
using LordaLia.Drawing.DisplayRects;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.IO;

namespace TFTDisplayEditor_7_inches
{
    public partial class WndSelectAnalogClock : Window
    {
        /// <summary>
        /// Source of lstStyles; it stays null until ShowDialog(IEnumerable) runs, and the delete
        /// and confirm handlers depend on it being set.
        /// </summary>
        private ObservableCollection<AnalogClockThemeItem> AvailableThemes { get; set; }

        public WndSelectAnalogClock()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Returns the Name of the selected item after OK, which is the capitalised form, or null
        /// on cancel. With OK but no selection, the null cast makes .Name throw, and the empty
        /// catch turns that into a null result.
        /// </summary>
        public string ShowDialog( IEnumerable<AnalogClockThemeItem> availableItems )
        {
            AvailableThemes = new ObservableCollection<AnalogClockThemeItem>(availableItems);
            lstStyles.ItemsSource = AvailableThemes;

            // The parameterless base ShowDialog blocks until a handler sets DialogResult.
            if (ShowDialog() == true)
            {
                string itemName = null;

                try
                {
                    itemName = (lstStyles.SelectedItem as AnalogClockThemeItem).Name;
                }
                catch { }

                return itemName;
            }
            else return null;
        }

        private void btnOk_Click(object sender, RoutedEventArgs e)
        {
            // Setting DialogResult closes the modal window and becomes the value that ShowDialog()
            // returns.
            DialogResult = true;
        }

        private void btnCancel_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = false;
        }

        private void btnAddCustomTheme_Click(object sender, RoutedEventArgs e)
        {
            // The list and OK are locked while a style is being defined;
            // btnConfirmCustomTheme_Click and btnCancelCustomTheme_Click turn them back on.
            lstStyles.IsEnabled = false;
            btnOk.IsEnabled = false;

            gridDefineNewStyle.Visibility = System.Windows.Visibility.Visible;
            btnAddCustomTheme.Visibility = System.Windows.Visibility.Hidden;
            btnDeleteCustomTheme.Visibility = System.Windows.Visibility.Hidden;
            btnConfirmCustomTheme.Visibility = System.Windows.Visibility.Visible;
            btnCancelCustomTheme.Visibility = System.Windows.Visibility.Visible;

            // The new item loads the default black images as a preview and is bound to the
            // definition grid through DataContext.
            AnalogClockThemeItem toAdd = new AnalogClockThemeItem( String.Format( @"{0}black\small.png", Global.DefaultAnalogueClockPath ),
                                                                   String.Format( @"{0}black\big.png", Global.DefaultAnalogueClockPath ),
                                                                   "Black" );

            // The Tags hold the paths the confirm handler copies from, so a style confirmed
            // without browsing gets copies of the black default images.
            imgBigFormat.Tag = String.Format(@"{0}black\big.png", Global.DefaultAnalogueClockPath);
            imgSmallFormat.Tag = String.Format(@"{0}black\small.png", Global.DefaultAnalogueClockPath);
            
            gridDefineNewStyle.DataContext = toAdd;
        }

        private void btnDeleteCustomTheme_Click(object sender, RoutedEventArgs e)
        {
            AnalogClockThemeItem toDelete = lstStyles.SelectedItem as AnalogClockThemeItem;

            if (toDelete != null &&
                MessageBox.Show(String.Format("{0} \"{1}\" ?", Global.Strings("ConfirmDeleteStyle"), toDelete.Name), Global.AppTitle, MessageBoxButton.OKCancel, MessageBoxImage.Question) == MessageBoxResult.OK)
            {
                // Folders are named with the lowercased style name, while Name returns a
                // capitalised form, so ToLower is needed to find the folder. For example, Name
                // "Red" gives folder "red".
                string styleFolderPath = String.Format(@"{0}{1}", Global.CustomAnalogueClockPath, toDelete.Name.ToLower());
                // If the folder is missing, nothing is deleted and the item stays in the list.
                if (Directory.Exists(styleFolderPath))
                {
                    bool ok = true;

                    try
                    {
                        Directory.Delete(styleFolderPath, true);
                    }
                    catch
                    {
                        ok = false;
                    }

                    // The item leaves the list only when the folder was really removed, so the
                    // list keeps matching the disk.
                    if (ok)
                    {
                        AvailableThemes.Remove(toDelete);
                    }
                    
                }
            }
        }

        /// <summary>
        /// Returns the full path of the chosen image file, or null when the user cancels the file
        /// dialog.
        /// </summary>
        private string SelectImage()
        {
            string selectedFile = null;

            System.Windows.Forms.OpenFileDialog odlg = new System.Windows.Forms.OpenFileDialog();
            odlg.DefaultExt = ".ssd";
            // The file dialog starts in the Projects folder under the application path.
            odlg.InitialDirectory = String.Format("{0}\\Projects", Global.AppPath);
            odlg.FileName = "";
            odlg.Filter = "Images (*.bmp; *.jpg; *.jpeg; *.png)|*.bmp;*.jpg;*.jpeg;*.png|JPEG Image File (*jpg; *.jpeg)|*.jpg;*.jpeg|Immagine Bitmap (*.bmp)|*.bmp|Immagine PNG (*.png)|*.png";
            odlg.FilterIndex = 0;

            if (odlg.ShowDialog() == System.Windows.Forms.DialogResult.OK)
            {
                selectedFile = odlg.FileName;
            }

            return selectedFile;
        }

        private void btnBrowseForBigImage_Click(object sender, RoutedEventArgs e)
        {
            string selectedFile = SelectImage();

            if( selectedFile != null )
            {
                // Decodes the file into a preview before accepting it, so a file that is not an
                // image is rejected here.
                BitmapImage bmp = new BitmapImage();

                // Create source.
                try
                {
                    using (FileStream stream = new FileStream(selectedFile, FileMode.Open, FileAccess.Read))
                    {
                        bmp.BeginInit();
                        // OnLoad makes EndInit read the whole image at once, so the bitmap stays
                        // usable after the using block closes the stream.
                        bmp.CacheOption = BitmapCacheOption.OnLoad;
                        bmp.StreamSource = stream;
                        bmp.EndInit();
                    }
                }
                catch
                {
                    // On a read or decode failure, the previous preview and Tag are left as they
                    // were.
                    return;
                }

                imgBigFormat.Source = bmp;
                // Tag is updated only after the image loaded, so confirm always copies from a file
                // that decoded.
                imgBigFormat.Tag = selectedFile;
            }
        }

        private void btnBrowseForSmallImage_Click(object sender, RoutedEventArgs e)
        {
            // Works like the big-image handler, but fills the small preview.
            string selectedFile = SelectImage();

            if( selectedFile != null )
            {
                BitmapImage bmp = new BitmapImage();

                // Create source.
                try
                {
                    using (FileStream stream = new FileStream(selectedFile, FileMode.Open, FileAccess.Read))
                    {
                        bmp.BeginInit();
                        bmp.CacheOption = BitmapCacheOption.OnLoad;
                        bmp.StreamSource = stream;
                        bmp.EndInit();
                    }
                }
                catch
                {
                    return;
                }

                imgSmallFormat.Source = bmp;
                imgSmallFormat.Tag = selectedFile;
            }
        }

        /// <summary>
        /// The name is checked, then the folder is prepared, then the images are written and the
        /// list is updated. Any failed check sets styleName to null, which skips the save and
        /// leaves the window in edit mode so the user can fix the name.
        /// </summary>
        private void btnConfirmCustomTheme_Click(object sender, RoutedEventArgs e)
        {
            string styleName = null;
            string styleFolderPath = null;

            try
            {
                styleName = txtStyleName.Text.ToLower();
                styleFolderPath = String.Format(@"{0}{1}", Global.CustomAnalogueClockPath, styleName );

                // Verify styleName use
                if (Global.DefaultAnalogClockStyleNames.Contains(styleName.ToLower()))
                {
                    // Default style names are refused without a message. The name box already
                    // disables confirm for them.
                    styleName = null;
                }
                // The style folder must sit directly inside the custom styles folder
                else if (!String.Equals(Path.GetDirectoryName(Path.GetFullPath(styleFolderPath)), Path.GetFullPath(Global.CustomAnalogueClockPath).TrimEnd('\\'), StringComparison.OrdinalIgnoreCase))
                {
                    // GetFullPath resolves segments such as "..", so the parent of the style
                    // folder must equal the custom root with its trailing backslash removed. A
                    // name like "a\b" or "..\x" ends up somewhere else and is refused. Format
                    // joins root and name with no separator, so this test assumes the root ends in
                    // a backslash.
                    MessageBox.Show(Global.Strings("InvalidName"), Global.AppTitle, MessageBoxButton.OK, MessageBoxImage.Error);
                    styleName = null;
                }
                // Create directory if not exists
                else if (!System.IO.Directory.Exists(styleFolderPath))
                {
                    try
                    {
                        // A failed create, for example because of characters a folder name can't
                        // hold, is reported as an invalid name.
                        System.IO.Directory.CreateDirectory(styleFolderPath);
                    }
                    catch
                    {
                        MessageBox.Show(Global.Strings("InvalidName"), Global.AppTitle, MessageBoxButton.OK, MessageBoxImage.Error);
                        styleName = null;
                    }
                }
                // Or, ask to overwrite
                else
                {
                    // Overwriting deletes the whole existing folder and makes it again empty, so
                    // the old images are gone before the new ones are saved.
                    if (MessageBox.Show(Global.Strings("StyleNameExists"), Global.AppTitle, MessageBoxButton.OKCancel, MessageBoxImage.Warning) == MessageBoxResult.OK)
                    {
                        System.IO.Directory.Delete(styleFolderPath, true);
                        System.IO.Directory.CreateDirectory(styleFolderPath);
                    }
                    else styleName = null;
                }
            }
            catch (Exception)
            {
                // Catches failures from the path calls, and from deleting or recreating a folder
                // that already exists, and reports them as an invalid name.
                MessageBox.Show(Global.Strings("InvalidName"), Global.AppTitle, MessageBoxButton.OK, MessageBoxImage.Error);
                styleName = null;
            }

            // Save images
            if (styleName != null && styleFolderPath != null && System.IO.Directory.Exists(styleFolderPath))
            {
                // The big image is scaled to 200x200 and the small one to 150x150 by the
                // Bitmap(Image, int, int) constructor, which ignores aspect ratio. Save failures
                // are swallowed, and the item then loads without the missing image.
                try
                {
                    using (Bitmap toSave = new Bitmap(imgBigFormat.Tag as string))
                    {
                        using (Bitmap resized = new Bitmap(toSave, 200, 200))
                        {
                            resized.Save(String.Format("{0}\\big.png", styleFolderPath), System.Drawing.Imaging.ImageFormat.Png);
                        }
                    }
                }
                catch { }

                try
                {
                    using (Bitmap toSave = new Bitmap(imgSmallFormat.Tag as string))
                    {
                        using (Bitmap resized = new Bitmap(toSave, 150, 150))
                        {
                            resized.Save(String.Format("{0}\\small.png", styleFolderPath), System.Drawing.Imaging.ImageFormat.Png);
                        }
                    }
                }
                catch { }

                // Add to theme list
                AnalogClockThemeItem toAdd = new AnalogClockThemeItem(String.Format("{0}{1}\\small.png", Global.CustomAnalogueClockPath, styleName),
                                                                      String.Format("{0}{1}\\big.png", Global.CustomAnalogueClockPath, styleName),
                                                                      String.Format("{0}{1}", styleName[ 0 ].ToString().ToUpper(), styleName.Substring(1) ) );

                // Check other item with the same name
                AnalogClockThemeItem already = null;
                // First throws when nothing matches; the catch turns that into null.
                try
                {
                    already = AvailableThemes.First(o => o.Name.ToLower() == styleName.ToLower());
                }
                catch
                {
                    already = null;
                }

                // Remove
                if (already != null)
                {
                    // Names are matched without regard to case, so overwriting a style replaces
                    // its list entry instead of adding a second one.
                    AvailableThemes.Remove(already);
                }

                // Add
                AvailableThemes.Add(toAdd);

                // Update ui
                gridDefineNewStyle.Visibility = System.Windows.Visibility.Hidden;
                // Back to normal mode, the same as a cancel. This runs only after a successful
                // confirm.
                lstStyles.IsEnabled = true;

                btnAddCustomTheme.Visibility = System.Windows.Visibility.Visible;
                btnDeleteCustomTheme.Visibility = System.Windows.Visibility.Visible;
                btnConfirmCustomTheme.Visibility = System.Windows.Visibility.Hidden;
                btnCancelCustomTheme.Visibility = System.Windows.Visibility.Hidden;

                btnOk.IsEnabled = true;
            }
        }

        private void btnCancelCustomTheme_Click(object sender, RoutedEventArgs e)
        {
            // Leaves edit mode without touching the disk; the bound draft item is simply no longer
            // used.
            gridDefineNewStyle.Visibility = System.Windows.Visibility.Hidden;
            lstStyles.IsEnabled = true;

            btnAddCustomTheme.Visibility = System.Windows.Visibility.Visible;
            btnDeleteCustomTheme.Visibility = System.Windows.Visibility.Visible;
            btnConfirmCustomTheme.Visibility = System.Windows.Visibility.Hidden;
            btnCancelCustomTheme.Visibility = System.Windows.Visibility.Hidden;

            btnOk.IsEnabled = true;
        }

        private void txtStyleName_TextChanged(object sender, TextChangedEventArgs e)
        {
            // Confirm starts enabled and is disabled when the trimmed text is empty or the
            // lowercased text is a default style name. For example, "   " disables it.
            btnConfirmCustomTheme.IsEnabled = true;

            // Name can't be empty
            if (txtStyleName.Text.Trim() == "")
            {
                btnConfirmCustomTheme.IsEnabled = false;
            }

            // Name can't be used
            if (Global.DefaultAnalogClockStyleNames.Contains(txtStyleName.Text.ToLower()))
            {
                btnConfirmCustomTheme.IsEnabled = false;
            }
        }

        private void lstStyles_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Delete is disabled first, so clearing the selection, where AddedItems is empty,
            // leaves it off.
            btnDeleteCustomTheme.IsEnabled = false;

            if (e.AddedItems.Count > 0)
            {
                AnalogClockThemeItem selected = e.AddedItems[0] as AnalogClockThemeItem;

                // Only custom styles can be deleted; built-in names are compared in lower case.
                if(selected != null && !Global.DefaultAnalogClockStyleNames.Contains(selected.Name.ToLower())) 
                {
                    btnDeleteCustomTheme.IsEnabled = true;
                }
            }
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // Sets the localized captions once the window has loaded.
            Title = Global.Strings("ClockFaceStyle");
            btnOk.Content = Global.Strings("OK");
            btnCancel.Content = Global.Strings("CANCEL");

            btnAddCustomTheme.Content = Global.Strings("AddCustomStyle");
            btnDeleteCustomTheme.Content = Global.Strings("DeleteCustomStyle");
            btnConfirmCustomTheme.Content = Global.Strings("ConfirmCustomStyle");
            btnCancelCustomTheme.Content = Global.Strings("CANCEL");

            btnBrowseForBigImage.Content = Global.Strings("BROWSE");
            btnBrowseForSmallImage.Content = Global.Strings("BROWSE");

            lblStyleName.Content = Global.Strings("StyleName");
            lblBigFormat.Content = Global.Strings("BigFormat");
            lblSmallFormat.Content = Global.Strings("SmallFormat");
        }

        /// <summary>
        /// A style's display name plus its two preview bitmaps, read fully into memory when the
        /// item is built.
        /// </summary>
        public class AnalogClockThemeItem
        {
            private BitmapImage m_BigImage;
            private BitmapImage m_SmallImage;
            private string m_Name;

            public BitmapImage BigImage
            {
                get { return m_BigImage; }
            }

            public BitmapImage SmallImage
            {
                get { return m_SmallImage; }
            }

            /// <summary>
            /// Drops both bitmap references; later reads of BigImage and SmallImage return null.
            /// </summary>
            public void ClearImages()
            {
                m_SmallImage = null;
                m_BigImage = null;
            }

            public string Name
            {
                // Capitalises the first character on every read, so "red" reads as "Red". An empty
                // name throws here. The setter stores the value unchanged.
                get { return String.Format("{0}{1}", m_Name[0].ToString().ToUpper(), m_Name.Substring(1)); }
                set { m_Name = value; }
            }

            /// <summary>
            /// Decodes with OnLoad so the file is closed once the bitmap is built. Open or decode
            /// errors go back to the constructor's caller.
            /// </summary>
            private void SetSourceImage(BitmapImage bmp, string imagePath)
            {
                // Create source.
                using (FileStream stream = new FileStream(imagePath, FileMode.Open, FileAccess.Read))
                {
                    bmp.BeginInit();
                    bmp.CacheOption = BitmapCacheOption.OnLoad;
                    bmp.StreamSource = stream;
                    bmp.EndInit();
                }
            }

            /// <summary>
            /// Note the order: the small path comes before the big path. A null or missing path
            /// leaves that image null instead of failing.
            /// </summary>
            public AnalogClockThemeItem(string smallImagePath, string bigImagePath, string name)
            {
                m_Name = name;

                if (bigImagePath != null && System.IO.File.Exists(bigImagePath))
                {
                    m_BigImage = new BitmapImage();

                    SetSourceImage(m_BigImage, bigImagePath);
                }

                if (smallImagePath != null && System.IO.File.Exists(smallImagePath))
                {
                    m_SmallImage = new BitmapImage();

                    SetSourceImage(m_SmallImage, smallImagePath);
                }
            }
        }
    }
}
