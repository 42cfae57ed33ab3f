using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Documents;
using System.Windows.Interop;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.Windows.Media.TextFormatting;
using System.Windows.Shapes;
using System.Windows.Threading;
using System.Xml.Linq;

using Microsoft.VisualBasic;
using Microsoft.VisualBasic.FileIO;
using System.Windows.Forms;

using TFTDisplayEditor_7_inches;
using LordaLia.Wpf.Controls;
using TFTDisplayEditor_7_inches.DisplayRects.Image;
using TFTDisplayEditor_7_inches.Properties;

using LordaLia.Drawing.DisplayRects;

using ICSharpCode.SharpZipLib;
using ICSharpCode.SharpZipLib.GZip;
using ICSharpCode.SharpZipLib.Tar;
using Xceed.Wpf.Toolkit;
using TFTDisplayEditor_7_inches.DisplayRects.Text;

using Color = System.Windows.Media.Color;
using Font = System.Drawing.Font;
using MessageBox = System.Windows.MessageBox;
using Point = System.Windows.Point;
using Win32 = Microsoft.Win32;

namespace TFTDisplayEditor_7_inches {
    /// <summary>
    /// Logica di interazione per MainWindow.xaml
    /// </summary>
    public partial class MainWindow : Window {
        #region Project Load and Save

        /// <summary>
        /// Writes an INI-like project. With tempFile set, only the [Head] section and the screen
        /// groups are written, and neither the cursor nor the current path changes. The writer is
        /// always closed here, including one passed in by the caller.
        /// </summary>
        void SaveProject(TextWriter f, string strPath, bool tempFile, bool forceBmpExt, bool forcePngExt) {
            if (!tempFile)
                _SetWaitCursor(true);

            // Create the project file
            if (f == null)
                f = File.CreateText(strPath);

            // Write the general file parameters
            f.WriteLine("[Head]");
            switch (Settings.Default.Resolution) {
                case "TFT28P":
                    f.WriteLine("Signature=TFT 2.8\"");
                    f.WriteLine(string.Format("Version={0}", "6.2.0.1"));
                    f.WriteLine(string.Format("Project Builder=VEG For TFT 2.8\" (Ver{0})", "6.2.0.1"));
                    f.WriteLine("Model=TFT 2.8\" Rev0");
                    f.WriteLine("Model Description=16bit-Color TFT-LCD Indicator (240x320)");
                    break;
                case "TFT70P":
                    f.WriteLine("Signature=TFT 7.0\"");
                    f.WriteLine(string.Format("Version={0}", "6.2.0.1"));
                    f.WriteLine(string.Format("Project Builder=VEG For TFT 7.0\" (Ver{0})", "6.2.0.1"));
                    f.WriteLine("Model=TFT 7.0\" Rev0");
                    f.WriteLine("Model Description=32bit-Color TFT-LCD Indicator (800x480)");
                    break;
                default:
                    f.WriteLine("Signature=SSD1906");
                    f.WriteLine(string.Format("Version={0}", "6.2.0.1"));
                    f.WriteLine(string.Format("Project Builder=VEG For SSD1906 (Ver{0})", "6.2.0.1"));
                    f.WriteLine("Model=SSD1906 Rev1");
                    f.WriteLine("Model Description=32bit-Color TFT-LCD Indicator 4.3'' (400x272)");
                    break;
            }
            // The date comes from DateTime.Today and the time from DateTime.Now, so the stamp is
            // "day/month/year hour:minute:second".
            f.WriteLine(string.Format("Build TimeStamp={0:dd/M/yyyy} {1:HH:mm:ss}", DateTime.Today, DateTime.Now));
            f.WriteLine(string.Format("ProjectName={0}", Global.ExtractProjectNameFromTitle(Title)));
            f.WriteLine("");

            // Save the floors and service messages tables
            groupMainScreen.Save(f, strPath, tempFile, "MainScreen", forceBmpExt, forcePngExt);
            // The emergency screen is saved only while its tab group is visible.
            if (groupEmergencyScreen.Visibility == System.Windows.Visibility.Visible)
                groupEmergencyScreen.Save(f, strPath, tempFile, "EmergencyScreen", forceBmpExt, forcePngExt);

            if (!tempFile) {
                // For TFT70P export paths of the form "%exp%/sysN/%/srcimgN/", the three
                // '%'-separated pieces collapse the table path to "%/sysN/"; e.g.
                // "%C:\out%/sys1/%/srcimg1/" gives "%/sys1/". Any other shape is kept as is.
                if (Settings.Default.Resolution == "TFT70P" && strPath.StartsWith("%")) {
                    string str = strPath.TrimStart(new char[] { '%' });
                    string[] strings = str.Split(new char[] { '%' });
                    if (strings.Length == 3)
                        strPath = string.Format("%{0}", strings[1]);
                }

                Global.FloorTable.Save(ref f, strPath);
                // TFT28P projects carry no service messages table.
                if (Settings.Default.Resolution != "TFT28P")
                    Global.ServiceMessages.Save(ref f, strPath);

                // Write the other program settings
                f.WriteLine("[ViewingOptions]");
                f.WriteLine("ViewZoomLevel={0}", Global.ViewZoom);
                f.WriteLine("VoicerEnVisible={0}", btnToggleVoicerEn.IsChecked);
                f.WriteLine("VoicerItVisible={0}", btnToggleVoicerIt.IsChecked);
                f.WriteLine("VoicerFrVisible={0}", btnToggleVoicerFr.IsChecked);
                f.WriteLine("VoicerDeVisible={0}", btnToggleVoicerDe.IsChecked);
                f.WriteLine("VoicerRuVisible={0}", btnToggleVoicerRu.IsChecked);
                f.WriteLine("VoicerEsVisible={0}", btnToggleVoicerEs.IsChecked);
                f.WriteLine("VoicerPtVisible={0}", btnToggleVoicerPt.IsChecked);
                f.WriteLine("VoicerCzVisible={0}", btnToggleVoicerCz.IsChecked);
                f.WriteLine();

                // The console font section exists only for TFT43P and is read back only for that
                // resolution.
                if (Settings.Default.Resolution == "TFT43P") {
                    f.WriteLine("[ConsolleFont]");
                    f.WriteLine("ConsolleFontName={0}", Global.ConsolleText.FontStyle.FontFamily.Name);
                    f.WriteLine("ConsolleFontBold={0}", Global.ConsolleText.FontStyle.Bold);
                    f.WriteLine("ConsolleFontItalic={0}", Global.ConsolleText.FontStyle.Italic);
                    f.WriteLine("ConsolleFontUnderline={0}", Global.ConsolleText.FontStyle.Underline);
                    f.WriteLine("ConsolleFontStrikeout={0}", Global.ConsolleText.FontStyle.Strikeout);
                    f.WriteLine();
                }
            }

            // Close the project file
            f.Close();

            if (!tempFile) {
                // The copy written into an export ('%' path) leaves the project where it was
                if (!strPath.StartsWith("%"))
                    m_ProjectFullPath = strPath;
                _SetWaitCursor(false);
            }
        }
        /// <summary>
        /// Writes ProjectN.ssd into the export folder, passing SaveProject a '%'-encoded path
        /// instead of a file name. TFT43P forces .bmp image extensions and TFT70P forces .png.
        /// Errors are swallowed, so a failed export leaves a partial file and no message.
        /// </summary>
        public void SaveProjectToExportPath(string strExpProjectNum) {
            string expPath = Global.ExportPath.TrimEnd(new char[] { '\\' });

            // Create the project file in the target directory
            TextWriter f = File.CreateText(string.Format("{0}/Project{1}.ssd", expPath, strExpProjectNum));
            if (Settings.Default.Resolution == "TFT28P") {
                string strPath = string.Format("%{0}%/sys{1}/%/srcimg{1}/", expPath, strExpProjectNum);
                try {
                    SaveProject(f, strPath, false, false, false);
                }
                catch {
                }
            }
            else if (Settings.Default.Resolution == "TFT43P") {
                string strPath = string.Format("%/sys{0}/", strExpProjectNum);
                try {
                    SaveProject(f, strPath, false, true, false);
                }
                catch {
                }
            }
            else {
                string strPath = string.Format("%{0}%/sys{1}/%/srcimg{1}/", expPath, strExpProjectNum);
                try {
                    SaveProject(f, strPath, false, false, true);
                }
                catch {
                }
            }
        }
        /// <summary>
        /// Returns null when the file cannot be read, has no [Head] section, or the user cancels
        /// the version warning; otherwise returns the stored project name, which is "" for temp
        /// loads or when absent.
        /// </summary>
        public string LoadProject(string strPath, bool tempFile) {
            string projectName = "";

            if (!tempFile) {
                m_bLoadingProject = true;
                _SetWaitCursor(true);
            }

            // Read the entire file in memory
            StringBuilder sb = null;
            Dictionary<string, string> items = null;
            try {
                TextReader f = File.OpenText(strPath);
                sb = new StringBuilder(f.ReadToEnd());
                f.Close();

                // Read the [Head] section
                items = Global.ReadProjectFileSection(sb, "[Head]");
                if (items == null)
                    throw new Exception(Global.Strings("INVALIDPRJ"));
            }
            catch (Exception e) {
                MessageBox.Show(e.Message, Global.AppTitle, MessageBoxButton.OK, MessageBoxImage.Error);
                if (!tempFile) {
                    _SetWaitCursor(false);
                    m_bLoadingProject = false;
                }
                return null;
            }

            // Make sure that the project version is the same as the editor version
            bool defProject = false;
            // Start from the editor version; it is replaced only when the file carries a
            // different, parseable version string.
            int projectVer  = Global.StringVersion2NumericVersion("6.2.0.1");
            // "DEFAULT" marks a default project: it loads without the version prompt and never
            // becomes the current project path. A [Head] without a Version key throws here,
            // outside the try above.
            if (items["Version"] == "DEFAULT")
                defProject = true;
            else if (items["Version"] != "6.2.0.1") {
                if (MessageBox.Show(Global.Strings("WARNDIFFVER"), Global.AppTitle, MessageBoxButton.OKCancel) == MessageBoxResult.Cancel) {
                    _SetWaitCursor(false);
                    m_bLoadingProject = false;
                    return null;
                }

                // Retrieve the version of the project being loaded
                try {
                    // An unparseable version falls back to the editor version, so the file is then
                    // treated as current.
                    projectVer = Global.StringVersion2NumericVersion(items["Version"]);
                }
                catch {
                    projectVer = Global.StringVersion2NumericVersion("6.2.0.1");
                }
            }

            // Restore to a clean project STATE, of the right resolution
            if (!tempFile) {
                // The resolution must be switched before _ResetProject and the group loads,
                // because everything after reads Settings.Default.Resolution. Any unknown
                // signature is taken as TFT70P, and a missing one as TFT43P, as the import does.
                string signature = items.ContainsKey("Signature") ? items["Signature"] : "TFT 4.3''";
                if (signature == "TFT 2.8\"")
                    Global.SwitchDisplayResolution("TFT28P");
                else if (signature == "SSD1906" || signature == "TFT 4.3''")
                    Global.SwitchDisplayResolution("TFT43P");
                else
                    Global.SwitchDisplayResolution("TFT70P");

                _ResetProject(false, false);

                if (items.ContainsKey("ProjectName") && items["ProjectName"] != null)
                    projectName = items["ProjectName"];
            }

            // Load the parameters groups
            groupMainScreen.Load(sb, strPath, tempFile, null, "MainScreen");
            groupEmergencyScreen.Load(sb, strPath, tempFile, groupMainScreen, "EmergencyScreen");

            // Only TFT70P projects from numeric version 6140 on may be repositioned automatically;
            // when that is declined, and for all other projects, the stored positions are turned
            // into position indexes.
            if (projectVer >= 6140 && Settings.Default.Resolution == "TFT70P") {
                if (!groupMainScreen.RepositionFieldsAutomatically())
                    groupMainScreen.UpdatePositionIndexesFromActualPosition();
                if (!groupEmergencyScreen.RepositionFieldsAutomatically())
                    groupEmergencyScreen.UpdatePositionIndexesFromActualPosition();
            }
            else {
                groupMainScreen.UpdatePositionIndexesFromActualPosition();
                groupEmergencyScreen.UpdatePositionIndexesFromActualPosition();
            }
            // Lift states saved as hidden are pushed through HideParameter so they appear in the
            // restore context menu, which is bound only to the main screen's list.
            if (!tempFile && Settings.Default.Resolution == "TFT70P") {
                // Prepare the stack of hidden lifts to be used for context-menu
                var htp  = from p in groupMainScreen.TargetDisplayParameters where p.RelatedDisplayRect is DisplayRects.Image.LiftState && p.IsHidden select p;
                foreach (var tp in htp)
                    groupMainScreen.HideParameter(tp);
                var htp2 = from p in groupEmergencyScreen.TargetDisplayParameters where p.RelatedDisplayRect is DisplayRects.Image.LiftState && p.IsHidden select p;
                foreach (var tp in htp2)
                    groupEmergencyScreen.HideParameter(tp);

                // Bind the context-menu
                mnuRestoreHiddenStates.ItemsSource = groupMainScreen.HiddenLiftStates;
            }

            // Restore the floor table
            if (!tempFile) {
                Global.LoadedProjectVersion = projectVer;
                if (Settings.Default.Resolution == "TFT70P") {
                    // TFT70P projects below numeric version 6110 are read with the old floor table
                    // layout.
                    bool oldProject = projectVer < 6110;
                    Global.FloorTable.Load(sb, strPath, oldProject);
                } else Global.FloorTable.Load(sb, strPath, false);
                // Floor messages are refreshed from index 0 after the floor table is loaded, so
                // the screens show the new table's text.
                groupMainScreen.UpdateFloorMessages(0);
                groupEmergencyScreen.UpdateFloorMessages(0);

                // Restore the service messages table
                Global.ServiceMessages.Load(sb, strPath);
            }

            // If all files are loaded, restore the value of settings
            if (!tempFile) {
                // Rotation is applied only after the groups are loaded, since it comes from the
                // loaded LCDRotation; it goes through Global.RotateDisplayRes directly, not the
                // rotate handlers.
                Global.RotateDisplayRes(groupMainScreen.Mode.LCDRotation);
                _ResizeMainPicture();

                UpdateSynthLanguageColumns();
                UpdateServMsgCaptions();
                SyncOptionsImage();

                // Reload viewing options
                bool[] visible = { true, true, true, false, false, false, false, false };
                items = Global.ReadProjectFileSection(sb, "[ViewingOptions]");
                if (items != null) {
                    if (items.ContainsKey("VoicerEnVisible"))
                        visible[0] = bool.Parse(items["VoicerEnVisible"]);
                    if (items.ContainsKey("VoicerItVisible"))
                        visible[1] = bool.Parse(items["VoicerItVisible"]);
                    if (items.ContainsKey("VoicerFrVisible"))
                        visible[2] = bool.Parse(items["VoicerFrVisible"]);
                    if (items.ContainsKey("VoicerDeVisible"))
                        visible[3] = bool.Parse(items["VoicerDeVisible"]);
                    if (items.ContainsKey("VoicerRuVisible"))
                        visible[4] = bool.Parse(items["VoicerRuVisible"]);
                    if (items.ContainsKey("VoicerEsVisible"))
                        visible[5] = bool.Parse(items["VoicerEsVisible"]);
                    if (items.ContainsKey("VoicerPtVisible"))
                        visible[6] = bool.Parse(items["VoicerPtVisible"]);
                    if (items.ContainsKey("VoicerCzVisible"))
                        visible[7] = bool.Parse(items["VoicerCzVisible"]);
                }

                // Load the consolle console if needed
                if (Settings.Default.Resolution == "TFT43P") {
                    items = Global.ReadProjectFileSection(sb, "[ConsolleFont]");
                    if (items != null) {
                        try {
                            System.Drawing.FontStyle fs = System.Drawing.FontStyle.Regular;
                            // A missing key or a font that cannot be created falls back to Arial;
                            // the size is always 18 pixels.
                            if (items["ConsolleFontBold"] == "True")
                                fs |= System.Drawing.FontStyle.Bold;
                            if (items["ConsolleFontItalic"] == "True")
                                fs |= System.Drawing.FontStyle.Italic;
                            if (items["ConsolleFontUnderline"] == "True")
                                fs |= System.Drawing.FontStyle.Underline;
                            if (items["ConsolleFontStrikeout"] == "True")
                                fs |= System.Drawing.FontStyle.Strikeout;
                            Global.ConsolleText.SetFont(new Font(items["ConsolleFontName"], (float)Math.Round(18.0), fs, GraphicsUnit.Pixel));
                        }
                        catch {
                            Global.ConsolleText.SetFont(new Font("Arial", (float)Math.Round(18.0), System.Drawing.FontStyle.Regular, GraphicsUnit.Pixel));
                        }
                    }
                }

                // Sync current params group
                tabParamsGroups.SelectedItem = tabGroupMainScreen;
                groupMainScreen.RefreshGridItems();
                groupEmergencyScreen.RefreshGridItems();
                m_SelectedScreen.DrawDisplay();

                // Bind the floor table
                gridFloorTable.ItemsSource = Global.FloorTable.Items;
                try {
                    UpdateFloorTableImageIndexesCombos();
                }
                catch {
                     
                }
                gridFloorTable.Items.Refresh();
                spinFirstFloor.DataContext = Global.FloorTable;

                // Bind the service messages table
                gridServiceMessages.ItemsSource = Global.ServiceMessages.Items;
                gridServiceMessages.Items.Refresh();

                // Reallocate the languages columns in order to reflect voicer languages visibility
                ReallocVoicerLangColumns(visible);

                // And synch the playlist edit control buttons
                SynchPlaylistControlButtons();

                // Success, now update the project pathname if opened
                if (!tempFile && !defProject)
                    m_ProjectFullPath = strPath;

                // end WAIT cursor
                _SetWaitCursor(false);
                // Cleared last, after binding and refreshing, so changes raised while loading
                // neither mark the document modified nor get past the loading guard.
                m_bDocModified = false;
                m_bLoadingProject = false;
            }

            // Return the name of the project loaded
            return projectName;
        }
        private void btnOpenProject_Click(object sender, RoutedEventArgs e) {
            if (!_CanReplaceCurrentProject())
                return;
            if (m_wndPreview != null)
                m_wndPreview.HideSlow();

            // Prompt the user in order to select the current project path
            System.Windows.Forms.OpenFileDialog openFileDialog = new System.Windows.Forms.OpenFileDialog();
            openFileDialog.Title            = Global.Strings("OPEN");
            openFileDialog.DefaultExt       = ".ssd";
            openFileDialog.InitialDirectory = string.Format("{0}\\Projects", Global.AppPath);
            openFileDialog.FileName         = "";
            openFileDialog.Filter           = "SSD Project (*.ssd)|*.ssd";
            if (openFileDialog.ShowDialog() == System.Windows.Forms.DialogResult.OK) {

                // Disable all controls until the load operation is complete
                EnableAllControls(false);

                // Try to open the project
                try {
                    if (LoadProject(openFileDialog.FileName, false) != null) {
                        // Update the window title bar
                        string name = System.IO.Path.GetFileNameWithoutExtension(openFileDialog.FileName);
                        Title = string.Format("{0} - {1}.ssd", Global.AppTitle, name);
                    }
                }
                catch (Exception e2) {
                    MessageBox.Show(e2.Message, Global.AppTitle, MessageBoxButton.OK, MessageBoxImage.Error);
                    Global.Log(string.Format("LoadProject() error in btnOpenProject_Click() => {0}", e2.Message));
                }

                // Re-enable all controls
                EnableAllControls(true);
            }
        }
        /// <summary>
        /// Deletes the "&lt;name&gt;_images" and "&lt;name&gt;_sounds" folders next to the project
        /// before saving, so the save rewrites them from scratch. Deletion failures are ignored.
        /// </summary>
        void ClearOldProjectStuff(string projectPath) {
            // Delete candidate project images directory
            string expPath = string.Format("{0}\\{1}_images", System.IO.Path.GetDirectoryName(projectPath), System.IO.Path.GetFileNameWithoutExtension(projectPath));
            if (Directory.Exists(expPath)) {
                try {
                    Directory.Delete(expPath, true);
                }
                catch (Exception e) {
                    string eMsg = e.Message;
                }
            }
            // Delete candidate project sounds directory
            string expPath2 = string.Format("{0}\\{1}_sounds", System.IO.Path.GetDirectoryName(projectPath), System.IO.Path.GetFileNameWithoutExtension(projectPath));
            if (Directory.Exists(expPath2)) {
                try {
                    Directory.Delete(expPath2, true);
                }
                catch(Exception e) {
                    string eMsg = e.Message;
                }
            }
        }
        private void btnSaveProjectAs_Click(object sender, RoutedEventArgs e) {
            // Prompt the user in order to select the current project path
            if (m_wndPreview != null)
                m_wndPreview.HideSlow();
            System.Windows.Forms.SaveFileDialog saveFileDialog = new System.Windows.Forms.SaveFileDialog();
            saveFileDialog.Title            = Global.Strings("SAVE");
            saveFileDialog.DefaultExt       = ".ssd";
            saveFileDialog.InitialDirectory = string.Format("{0}\\Projects", Global.AppPath);
            saveFileDialog.Filter           = "SSD Project (*.ssd)|*.ssd";
            saveFileDialog.FileName         = Global.ExtractProjectNameFromTitle(Title);
            if (saveFileDialog.ShowDialog() == System.Windows.Forms.DialogResult.OK) {
                // Disable all controls until the load operation is complete
                EnableAllControls(false);

                // Try to save the project to disk
                try {
                    ClearOldProjectStuff(saveFileDialog.FileName);

                    // Save the project
                    SaveProject(null, saveFileDialog.FileName, false, false, false);

                    // Update the title bar
                    string[] tmp = saveFileDialog.FileName.Split(new char[] { '\\' });
                    // The title takes the last '\\'-separated segment, which is the file name with
                    // its extension.
                    Title = string.Format("{0} - {1}", Global.AppTitle, tmp[tmp.GetUpperBound(0)]);
                    m_bDocModified = false;
                }
                catch (Exception e2) {
                    MessageBox.Show(e2.Message, Global.AppTitle, MessageBoxButton.OK, MessageBoxImage.Error);
                    Global.Log(string.Format("SaveProject() error in btnSaveProjectAs_Click() => {0}", e2.Message));
                }

                // Re-enable all controls
                EnableAllControls(true);
            }
        }
        private void btnSaveProject_Click(object sender, RoutedEventArgs e) {
            // If a project has already its own disk filename, simply overwrite it
            if (m_ProjectFullPath != "" && File.Exists(m_ProjectFullPath)) {
                // Disable all controls until the load operation is complete
                EnableAllControls(false);

                // Try to save the project to disk
                try {
                    ClearOldProjectStuff(m_ProjectFullPath);

                    // Save the project
                    SaveProject(null, m_ProjectFullPath, false, false, false);

                    // Update the title bar
                    Title = string.Format("{0} - {1}", Global.AppTitle, System.IO.Path.GetFileName(m_ProjectFullPath));
                    m_bDocModified = false;
                }
                catch (Exception e2) {
                    MessageBox.Show(e2.Message, Global.AppTitle, MessageBoxButton.OK, MessageBoxImage.Error);
                    Global.Log(string.Format("SaveProject() error in btnSaveProject_Click() => {0}", e2.Message));
                }

                // Re-enable all controls
                EnableAllControls(true);
            }
            else {
                // No current project pathname: Prompt the user in order to select the project path
                btnSaveProjectAs_Click(null, null);
            }
        }
        #endregion
        #region Undo/Redo Mechanism

        /// <summary>
        /// Before restoring, the current value is pushed as a redo entry of the same kind (floor
        /// table cell or parameter). m_RestoringAction suppresses recording new undo entries while
        /// the value is restored. If restoring throws, the redo entry stays and the undo entry is
        /// still dropped.
        /// </summary>
        private void btnUndo_Click(object sender, RoutedEventArgs e) {
            if (m_UndoableActions == null || m_UndoableActions.Count < 1)
                return;

            // Restore the last UndoableAction
            var a = m_UndoableActions.Last();

            m_RestoringAction = true;
            try {
                // Move it to redo stack
                if (a.FloorTableItemAffected != null)
                    m_RedoableActions.Add(new UndoRedoAction(a.FloorTableItemAffected, a.GetCurrentValue(), a.FloorTableItemProperty));
                else m_RedoableActions.Add(new UndoRedoAction(a.ParameterAffected, a.GetCurrentValue()));
                this.btnRedo.IsEnabled = true;

                // Restore its value
                a.RestoreLastValue();
            }
            catch {
            }
            m_RestoringAction = false;

            // Remove itself from undo (last) valid action
            m_UndoableActions.Remove(a);
            if (m_UndoableActions.Count < 1)
                this.btnUndo.IsEnabled = false;
        }
        /// <summary>
        /// Mirror of undo: the current value goes to the undo stack before the redo value is
        /// applied, and the redo entry is removed even when restoring fails.
        /// </summary>
        private void btnRedo_Click(object sender, RoutedEventArgs e) {
            if (m_RedoableActions == null || m_RedoableActions.Count < 1)
                return;

            // Restore the last UndoableAction
            var a = m_RedoableActions.Last();

            m_RestoringAction = true;
            try {
                // Move it to undo stack
                if (a.FloorTableItemAffected != null)
                    m_UndoableActions.Add(new UndoRedoAction(a.FloorTableItemAffected, a.GetCurrentValue(), a.FloorTableItemProperty));
                else m_UndoableActions.Add(new UndoRedoAction(a.ParameterAffected, a.GetCurrentValue()));
                this.btnUndo.IsEnabled = true;

                // Restore its value
                a.RestoreLastValue();
            }
            catch {
            }
            m_RestoringAction = false;

            // Remove itself from redo (last) valid action
            m_RedoableActions.Remove(a);
            if (m_RedoableActions.Count < 1)
                this.btnRedo.IsEnabled = false;
        }

        #endregion
        #region Root Display Rotation
        /// <summary>
        /// Rotation resets both screens to default horizontal rects and options (index 0). A null
        /// sender marks a call from undo/redo: no view backup, no restore, and no new undo entry.
        /// Only oldRot is recorded for undo.
        /// </summary>
        public void btnRotate0Deg_Click(object sender, RoutedEventArgs e) {
            // Hide the button DropDown
            btnChangeDisplayRotation.IsOpen = false;

            // Avoid to reset rotation when loading project
            if (m_bLoadingProject)
                return;

            // Check if rotation is the same
            if (groupMainScreen.Mode.LCDRotation == StandardRotations._0deg)
                return;

            // Backup rotation type
            StandardRotations oldRot = groupMainScreen.Mode.LCDRotation;

            // If the mouse cursor is inside the spreadsheet, backup at this moment the current rects
            if (sender != null)
                BackupCurrentView();

            // Switch to a fresh rotated display settings
            Global.RotateDisplayRes(StandardRotations._0deg);
            _ResizeMainPicture();

            // Change rotation type of display area
            groupMainScreen.Mode.LCDRotation = StandardRotations._0deg;
            groupMainScreen.SetDefaultRects(0);
            groupMainScreen.SetDefaultOptionsH();

            // Do the same for the main emergengy screen
            groupEmergencyScreen.SetDefaultRects(0);
            groupEmergencyScreen.SetDefaultOptionsH();

            // Sync Display Scale & Viewing options
            SyncZoomValues();
            SyncOptionsImage();

            // Do this before forcing a DataGrid refresh: recalculate all rects DX, DY values
            if (sender != null && IsThereBackupForView(StandardRotations._0deg))
                RestorePreviousView();

            // Redraw the current display
            m_SelectedScreen.DrawDisplay();

            // Refresh grid view
            m_SelectedScreen.RefreshGridItems();
            SomeDocumentValueChanged(null);

            // Do we need to proceed?
            if (sender != null && Global.AppMainWindow.IsRestoringAction == false)
                UndoRedoBackupAction(null, oldRot);
        }
        /// <summary>
        /// Same sequence as 0 degrees, but with the vertical defaults (index 1) for a portrait
        /// layout.
        /// </summary>
        public void btnRotate90Deg_Click(object sender, RoutedEventArgs e) {
            // Hide the button DropDown
            btnChangeDisplayRotation.IsOpen = false;

            // Avoid to reset rotation when loading project
            if (m_bLoadingProject)
                return;

            // Check if rotation is the same
            if (groupMainScreen.Mode.LCDRotation == StandardRotations._90deg)
                return;

            // Backup rotation type
            StandardRotations oldRot = groupMainScreen.Mode.LCDRotation;

            // If the mouse cursor is inside the spreadsheet, backup at this moment the current rects
            if (sender != null)
                BackupCurrentView();

            // Switch to a fresh rotated display settings
            Global.RotateDisplayRes(StandardRotations._90deg);
            _ResizeMainPicture();

            // Change rotation type of display area
            groupMainScreen.Mode.LCDRotation = StandardRotations._90deg;
            groupMainScreen.SetDefaultRects(1);
            groupMainScreen.SetDefaultOptionsV();

            // Do the same for the main emergengy screen
            groupEmergencyScreen.SetDefaultRects(1);
            groupEmergencyScreen.SetDefaultOptionsV();

            // Sync Display Scale & Viewing options
            SyncZoomValues();
            SyncOptionsImage();

            // Do this before forcing a DataGrid refresh: recalculate all rects DX, DY values
            if (sender != null && IsThereBackupForView(StandardRotations._90deg))
                RestorePreviousView();

            // Redraw the current display
            m_SelectedScreen.DrawDisplay();

            // Refresh grid view
            m_SelectedScreen.RefreshGridItems();
            SomeDocumentValueChanged(null);

            // Do we need to proceed?
            if (sender != null && Global.AppMainWindow.IsRestoringAction == false)
                UndoRedoBackupAction(null, oldRot);
        }
        /// <summary>
        /// 180 degrees reuses the horizontal defaults of 0 degrees.
        /// </summary>
        public void btnRotate180Deg_Click(object sender, RoutedEventArgs e) {
            // Hide the button DropDown
            btnChangeDisplayRotation.IsOpen = false;

            // Avoid to reset rotation when loading project
            if (m_bLoadingProject)
                return;

            // Check if rotation is the same
            if (groupMainScreen.Mode.LCDRotation == StandardRotations._180deg)
                return;

            // Backup rotation type
            StandardRotations oldRot = groupMainScreen.Mode.LCDRotation;

            // If the mouse cursor is inside the spreadsheet, backup at this moment the current rects
            if (sender != null)
                BackupCurrentView();

            // Switch to a fresh rotated display settings
            Global.RotateDisplayRes(StandardRotations._180deg);
            _ResizeMainPicture();

            // Change rotation type of display area
            groupMainScreen.Mode.LCDRotation = StandardRotations._180deg;
            groupMainScreen.SetDefaultRects(0);
            groupMainScreen.SetDefaultOptionsH();

            // Do the same for the main emergengy screen
            groupEmergencyScreen.SetDefaultRects(0);
            groupEmergencyScreen.SetDefaultOptionsH();

            // Sync Display Scale & Viewing options
            SyncZoomValues();
            SyncOptionsImage();

            // Do this before forcing a DataGrid refresh: recalculate all rects DX, DY values
            if (sender != null && IsThereBackupForView(StandardRotations._180deg))
                RestorePreviousView();

            // Redraw the current display
            m_SelectedScreen.DrawDisplay();

            // Refresh grid view
            m_SelectedScreen.RefreshGridItems();
            SomeDocumentValueChanged(null);

            // Do we need to proceed?
            if (sender != null && Global.AppMainWindow.IsRestoringAction == false)
                UndoRedoBackupAction(null, oldRot);
        }
        /// <summary>
        /// 270 degrees reuses the vertical defaults of 90 degrees.
        /// </summary>
        public void btnRotate270Deg_Click(object sender, RoutedEventArgs e) {
            // Hide the button DropDown
            btnChangeDisplayRotation.IsOpen = false;

            // Avoid to reset rotation when loading project
            if (m_bLoadingProject)
                return;

            // Check if rotation is the same
            if (groupMainScreen.Mode.LCDRotation == StandardRotations._270deg)
                return;

            // Backup rotation type
            StandardRotations oldRot = groupMainScreen.Mode.LCDRotation;

            // If the mouse cursor is inside the spreadsheet, backup at this moment the current rects
            if (sender != null)
                BackupCurrentView();

            // Switch to a fresh rotated display settings
            Global.RotateDisplayRes(StandardRotations._270deg);
            _ResizeMainPicture();

            // Change rotation type of display area
            groupMainScreen.Mode.LCDRotation = StandardRotations._270deg;
            groupMainScreen.SetDefaultRects(1);
            groupMainScreen.SetDefaultOptionsV();

            // Do the same for the main emergengy screen
            groupEmergencyScreen.SetDefaultRects(1);
            groupEmergencyScreen.SetDefaultOptionsV();

            // Sync Display Scale & Viewing options
            SyncZoomValues();
            SyncOptionsImage();

            // Do this before forcing a DataGrid refresh: recalculate all rects DX, DY values
            if (sender != null && IsThereBackupForView(StandardRotations._270deg))
                RestorePreviousView();

            // Redraw the current display
            m_SelectedScreen.DrawDisplay();

            // Refresh grid view
            m_SelectedScreen.RefreshGridItems();
            SomeDocumentValueChanged(null);

            // Do we need to proceed?
            if (sender != null && Global.AppMainWindow.IsRestoringAction == false)
                UndoRedoBackupAction(null, oldRot);
        }

        #endregion

        #region Animation Control
        private void btnStartAnimation_Click(object sender, RoutedEventArgs e) {
            StartAnimation();
        }
        private void btnStopAnimation_Click(object sender, RoutedEventArgs e) {
            StopAnimation(true);
        }
        /// <summary>
        /// Animates LiftDirRect unless another rect was already selected. A rect of any other kind
        /// leaves msecs at 0, so the timer ticks at the dispatcher's minimum interval.
        /// </summary>
        void StartAnimation(bool fromUser = true) {
            // If needed, backup current animation state
            if (m_SelectedScreen.AnimatingRect == null)
                m_SelectedScreen.AnimatingRect = m_SelectedScreen.LiftDirRect;

            // Start animating the current widget
            int msecs = 0;
            if (m_SelectedScreen.AnimatingRect is AnimatedImageDisplayRect) {
                (m_SelectedScreen.AnimatingRect as AnimatedImageDisplayRect).StartAnimation();
                msecs = (m_SelectedScreen.AnimatingRect as AnimatedImageDisplayRect).AnimationSpeed;
            }
            else if (m_SelectedScreen.AnimatingRect is TextDisplayRect && (m_SelectedScreen.AnimatingRect as TextDisplayRect).Scrolling != TextDisplayRect.ScrollingTypes.None) {
                (m_SelectedScreen.AnimatingRect as TextDisplayRect).StartScrollingAnimation();
                msecs = (m_SelectedScreen.AnimatingRect as TextDisplayRect).ScrollingSpeed;
            }
            else if (m_SelectedScreen.AnimatingRect is AnalogueClock) {
                (m_SelectedScreen.AnimatingRect as AnalogueClock).EnableAnimation(true);
                msecs = 1000;
            }

            if (m_Timer == null)
                m_Timer = new DispatcherTimer();
            m_TimerTicksCounter = 0;
            m_Timer.Interval = new TimeSpan(0, 0, 0, 0, msecs);
            // A handler is added on every start. Because the timer instance is reused, earlier
            // handlers stay attached unless StopAnimation detaches them.
            m_Timer.Tick += new EventHandler(m_Timer_Tick);
            m_Timer.Start();

            // Update GUI button state
            if (fromUser) {
                btnStopAnimation.IsEnabled = true;
                btnStartAnimation.IsEnabled = false;
            }

            // Redraw display for the first time
            m_SelectedScreen.DrawDisplayWithout(m_SelectedScreen.AnimatingRect);
        }

        #endregion
        #region Main Menu Commands

        private void mnuItemFileExit_Click(object sender, RoutedEventArgs e) {
            Close();
        }

        #endregion
    }
}
