using System;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Collections.Generic;
using LordaLia.Wpf.Controls.Localization;

namespace LordaLia.Wpf.Controls
{
    /// <summary>
    /// Folder browser 
    /// </summary>
    public partial class WndFolderBrowser : Window
    {
        public WndFolderBrowser()
        {
            this.InitializeComponent();            
        }

        /// <summary>
        /// Fill the tree elements with drive/folders
        /// </summary>
        /// <param name="rootDrive">Drive to show. Second, third etc levels are folders</param>
        /// <param name="owner">Owner window</param>
        /// <returns>Dialog result. True if OK, False or null if Cancel</returns>
        public bool? ShowFolderTree(string rootDrive, Window owner, StringManager strings)
        {
            // Any failure while building the tree is ignored and the dialog is still shown,
            // possibly empty or without an owner.
            try
            {
                this.treeElements.IsTextSearchEnabled = true;
                this.treeElements.Items.Clear();
                TreeViewItem root = new TreeViewItem();
                // This text starts every path built by GetFullPath, so it should end with a
                // separator, e.g. "C:\".
                root.Header = new TreeViewImageItem(rootDrive, "Images/Hard_Drive.png");
                root.IsExpanded = true;
                this.treeElements.Items.Add(root);

                AppendChildrenDirs(rootDrive, root);

                this.Owner = owner;
                this.WindowStartupLocation = WindowStartupLocation.CenterOwner;
            }
            catch (Exception)
            {
            }

            // Captions are set outside the try, so they apply even if the tree failed to load.
            if (strings != null)
            {
                this.btnOk.Content = strings.Strings["OK"];
                this.btnCancel.Content = strings.Strings["CANCEL"];
            }

            return this.ShowDialog();
        }



        /// <summary>
        /// Adds child folders to the node
        /// </summary>
        /// <param name="rootDir">Folder of the node</param>
        /// <param name="previousItem">Node</param>
        private void AppendChildrenDirs(string rootDir, TreeViewItem previousItem)
        {
            // Drops the dummy node or an earlier listing. Each expansion relists the folder and
            // resets deeper levels to collapsed.
            previousItem.Items.Clear();

            string[] directories = null;

            try
            {
                directories = Directory.GetDirectories(rootDir, "*", SearchOption.TopDirectoryOnly);
            }
            catch
            {
                //Access denied or similar
                return;
            }

            TreeViewItem temp;
            foreach (string directory in directories)
            {
                temp = new TreeViewItem();
                temp.Header = new TreeViewImageItem(Path.GetFileName(directory), "Images/Folder_Closed.png");                
                temp.IsExpanded = false;                
                string[] chld = null;
                try
                {
                    chld = Directory.GetDirectories(directory);
                }
                catch
                {
                    // A folder whose subfolders can't be listed is left out of the tree entirely.
                    continue;
                }
                // Only folders with subfolders get a dummy child and the handlers. The dummy makes
                // the expander show and is replaced on the first expansion.
                if (chld.Length > 0) //Check if the folder have children folder
                {
                    
                    temp.Items.Add(new TreeViewItem() { Header = "" }); //Add a dummy node
                    temp.Expanded += new RoutedEventHandler(item_Expanded);
                    temp.Collapsed += new RoutedEventHandler(item_Collapsed);                   
                }
                
                previousItem.Items.Add(temp);
            }
        }

        /// <summary>
        /// Event when the node collapses. Changes the node's image
        /// </summary>
        /// <param name="sender">Node</param>
        /// <param name="e"></param>
        private void item_Collapsed(object sender, RoutedEventArgs e)
        {
            ((sender as TreeViewItem).Header as TreeViewImageItem).Image = "Images/Folder_Closed.png";
        }

        /// <summary>
        /// Event when the node expands. Changes the node's image and adds its children
        /// </summary>
        /// <param name="sender">Node</param>
        /// <param name="e"></param>
        private void   item_Expanded(object sender, RoutedEventArgs e)
        {           
            // The event bubbles up from the node that actually expanded. A node with no items has
            // nothing to relist.
            if ((e.OriginalSource as TreeViewItem).Items == null || (e.OriginalSource as TreeViewItem).Items.Count < 1 )
            {
                e.Handled = true;
                return;
            }

            TreeViewItem item = sender as TreeViewItem;
            
            //Refresh in case something changed
            AppendChildrenDirs(GetFullPath(item), sender as TreeViewItem);            

            (item.Header as TreeViewImageItem).Image = "Images/Folder_Open.png";            
            // Stops the event from reaching ancestor nodes, whose handlers would otherwise relist
            // their own folders and discard this node.
            e.Handled = true;
        }

        /// <summary>
        /// Gets the full path of a node, including its parents
        /// </summary>
        /// <param name="item">TreeViewNode</param>
        /// <returns>Full path of the folder</returns>
        private string GetFullPath(TreeViewItem item)
        {
            List<string> paths = new List<string>();
            paths.Add((item.Header as TreeViewImageItem).Description);
            // Walks up until the parent is the TreeView itself, collecting names from the leaf
            // upward.
            while (item.Parent != null && item.Parent is TreeViewItem)
            {
                item = item.Parent as TreeViewItem;
                paths.Add((item.Header as TreeViewImageItem).Description);
            }

            // The root text is appended with no separator after it, and later names are joined
            // with one. Example: ["Me", "Users", "C:\"] gives "C:\Users\Me".
            StringBuilder sb = new StringBuilder(paths.Last());
            if (paths.Count > 1)
            {
                sb.Append(paths[paths.Count - 2]);
                for (int i = paths.Count - 3; i > -1; i--)
                {
                    sb.Append(Path.DirectorySeparatorChar);
                    sb.Append(paths[i]);
                }
            }
            
            return sb.ToString();
        }


        /// <summary>
        /// Currently selected path
        /// </summary>
        public string SelectedPath
        {
            get
            {
                // With nothing selected, the drive root's path is returned. Throws if the tree has
                // no items.
                if (this.treeElements.SelectedItem != null)
                    return GetFullPath(this.treeElements.SelectedItem as TreeViewItem);
                else
                    return GetFullPath(this.treeElements.Items[0] as TreeViewItem);
            }
        }

        private void btnOk_Click(object sender, RoutedEventArgs e)
        {
            this.DialogResult = true;
        }

        private void btnCancel_Click(object sender, RoutedEventArgs e)
        {
            this.DialogResult = false;
        }
    }
}
