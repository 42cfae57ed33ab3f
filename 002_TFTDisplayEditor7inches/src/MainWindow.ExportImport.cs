/*
 * Exports the edited display project to a folder on a chosen drive, imports it back, lets the user
 * pick the export drive and folder, and tracks when the document has unsaved changes. On export,
 * btnExport_Click turns the cboExpProjNum index into a file-name suffix, checks the drive and asks
 * before overwriting. It then hands off to the TFT70, TFT43 or TFT28 exporter according to
 * Settings.Default.Resolution, and CleanExportPath, CreateOutputPaths and WriteExportConfigFile
 * build names of the form ExportPath/<name><suffix>. On import, CheckImportProjType reads the
 * [Head] section of the exported project file to pick an importer, and ImportProject70 unpacks
 * tar.bz2 archives into AppRepository before loading the project. The handlers share
 * Global.ExportPath, m_bLoadingProject (which mutes change tracking and redraws during loads),
 * m_SelectedScreen and m_PreviousDriveIndex.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using System.Windows;
using System.Windows.Media;
using System.Windows.Forms;
using System.Windows.Input;
using System.Windows.Controls;
using System.Windows.Threading;

using System.Windows.Interop;

using Microsoft.Win32;

using LordaLia.Drawing;
using LordaLia.Drawing.DisplayRects;
using LordaLia.Wpf.Controls;
using ICSharpCode.SharpZipLib.Tar;
using ICSharpCode.SharpZipLib.GZip;
using ICSharpCode.SharpZipLib.BZip2;
using TFTDisplayEditor_7_inches.Properties;
using TFTDisplayEditor_7_inches.DisplayRects;
using TFTDisplayEditor_7_inches.DisplayRects.Image;
using TFTDisplayEditor_7_inches.Devices;
using System.Windows.Markup;


using System.Runtime.CompilerServices;


namespace TFTDisplayEditor_7_inches
{
    /// <summary>
    /// Logica di interazione per MainWindow.xaml
    /// </summary>
    public partial class MainWindow : Window
    {
        #region Main Window Methods

        /// <summary>
        /// Sizes the service-messages grid columns to match the separate header grid. Exceptions
        /// are swallowed, so if the layout has not been measured yet the current widths are kept
        /// and the method can simply be called again later.
        /// </summary>
        void AdjustServiceMessagesColumnWidths()
	    {
            try
            {
                gridServiceMessagesColumnHeaders.MaxWidth = this.scrollGridServiceMessages.ActualWidth;
                gridServiceMessagesDescColumn.Width = gridServiceMessagesColumnHeaders.ColumnDefinitions[0].ActualWidth;
            }
            catch
            {
            }

            // Header column 0 sizes the description column, and voice columns are matched from
            // header column 2 onward in steps of 2. For example, with only English and French
            // checked, English takes header 2 and French takes header 4; Italian is skipped and
            // uses up no header index.
            int headerIndex = 2;

            try
            {
                // Unchecked languages do not advance the index, so this language order has to
                // match the left-to-right order of the header columns.
                _AdjustServiceMessagesColumnWidth(gridServiceSynthWav0, btnToggleVoicerEn, ref headerIndex);
                _AdjustServiceMessagesColumnWidth(gridServiceSynthWav1, btnToggleVoicerIt, ref headerIndex);
                _AdjustServiceMessagesColumnWidth(gridServiceSynthWav2, btnToggleVoicerFr, ref headerIndex);
                _AdjustServiceMessagesColumnWidth(gridServiceSynthWav3, btnToggleVoicerDe, ref headerIndex);
                _AdjustServiceMessagesColumnWidth(gridServiceSynthWav4, btnToggleVoicerRu, ref headerIndex);
                _AdjustServiceMessagesColumnWidth(gridServiceSynthWav5, btnToggleVoicerEs, ref headerIndex);
                _AdjustServiceMessagesColumnWidth(gridServiceSynthWav6, btnToggleVoicerPt, ref headerIndex);
                _AdjustServiceMessagesColumnWidth(gridServiceSynthWav7, btnToggleVoicerCz, ref headerIndex);
            }
            catch
            {
            }
	    }

        /// <summary>
        /// Changes the width only when the language toggle is checked and the header index is in
        /// range. It then sets the width to that header's width plus 2 and moves the shared index
        /// on by 2; otherwise the column and the index are left unchanged.
        /// </summary>
        void _AdjustServiceMessagesColumnWidth(System.Windows.Controls.DataGridColumn column, System.Windows.Controls.MenuItem relatedToggleButton, ref int currHeaderIndex)
        {
            if (relatedToggleButton.IsChecked && currHeaderIndex < gridServiceMessagesColumnHeaders.ColumnDefinitions.Count)
            {
                column.Width = gridServiceMessagesColumnHeaders.ColumnDefinitions[currHeaderIndex].ActualWidth + 2;
                currHeaderIndex += 2;
            }
        }

        #endregion

        #region Export folder config methods

        /// <summary>
        /// Returns the combo index to select. The list is rebuilt only when the combo is enabled
        /// and the number of drives differs from m_nDrivesCount. If one drive is swapped for
        /// another and the count stays the same, the old list is kept.
        /// </summary>
        int FillComboDrives()
        {
            if (!cboDrives.IsEnabled) return cboDrives.SelectedIndex; // allora non riempo la combo Drives e ritorno subito...

            DriveInfo[] drivesList = DriveInfo.GetDrives();
            if (drivesList.Length == m_nDrivesCount) return cboDrives.SelectedIndex; // la combo è già riempita con i drives disponibili...

            m_nDrivesCount = drivesList.Length;

            // When no drive C is found, the first entry is selected.
            int selectedIndex   = 0;
            int drivesC         = 0;
            string itemText     = "";
            cboDrives.Items.Clear();
            ComboDrivesItemTemplate item = null;

            // Network and CD-ROM drives, and any drive type not handled below, get no combo item.
            foreach (DriveInfo de in DriveInfo.GetDrives())
            {
                switch (de.DriveType)
                {
                    case DriveType.Removable:
                        // A:\ and B:\ are labelled as floppies without touching IsReady or
                        // VolumeLabel.
                        if (de.Name == "A:\\" || de.Name == "B:\\")
                        {
                            itemText = string.Format("Unità Disco Floppy ({0})", de.Name);
                            item = new ComboDrivesItemTemplate("Images/3.5_Disk_Drive.png", itemText, ComboDrivesItemTemplate.DriveIconType.Floppy);
                        }
                        else
                        {
                            // DriveInfo.VolumeLabel throws when the drive is not ready, so the
                            // label is read only after IsReady is checked. A ready drive with an
                            // empty label falls back to a generic name.
                            if (de.IsReady)
                                itemText = string.Format("{0} ({1})", de.VolumeLabel != "" ? de.VolumeLabel : "Disco Rimovibile", de.Name);
                            else
                                itemText = string.Format("Disco Rimovibile {0}", de.Name);
                            item = new ComboDrivesItemTemplate("Images/smartmed.png", itemText, ComboDrivesItemTemplate.DriveIconType.Removable);
                        }
                        cboDrives.Items.Add(item);
                        break;

                    case DriveType.Fixed:
                        // The system drive is found by prefix: a system folder such as
                        // "C:\Windows\system32" starts with "C:\", so drive C gets the system
                        // icon.
                        string sysDrive = Environment.GetFolderPath(Environment.SpecialFolder.System);
                        if (sysDrive.StartsWith(de.Name))
                        {
                            if (de.IsReady)
                                itemText = string.Format("{0} ({1})", de.VolumeLabel != "" ? de.VolumeLabel : "Disco locale", de.Name);
                            else
                                itemText = string.Format("Disco Locale ({0})", de.Name);
                            item = new ComboDrivesItemTemplate("Images/SysDrive.png", itemText, ComboDrivesItemTemplate.DriveIconType.System);
                        }
                        else
                        {
                            if (de.IsReady)
                                itemText = string.Format("{0} ({1})", de.VolumeLabel != "" ? de.VolumeLabel : "Disco locale", de.Name);
                            else
                                itemText = string.Format("Disco Locale ({0})", de.Name);
                            item = new ComboDrivesItemTemplate("Images/Hard_Drive.png", itemText, ComboDrivesItemTemplate.DriveIconType.Fixed);
                        }
                        cboDrives.Items.Add(item);
                        break;

                    case DriveType.Network:
                        break;

                    case DriveType.CDRom:
                        break;
                }

                // DriveInfo.ToString returns the drive name. drivesC is incremented for every
                // drive in the loop, whether or not it was added to the combo.
                if (de.ToString() == "C:\\")
                    selectedIndex = drivesC;

                drivesC++;
            }

            return selectedIndex;
        }

        /// <summary>
        /// Returns true when the file is missing or has been deleted. If Delete throws, it shows
        /// the write-access message and returns false. After a successful Delete it polls every 10
        /// ms, pumping WinForms messages, until File.Exists reports the file gone.
        /// </summary>
        bool _SecureDeleteFile(string filePath)
        {
            if (File.Exists(filePath))
            {
                try { File.Delete(filePath); }
                catch 
                {
                    System.Windows.MessageBox.Show(Global.Strings("WRACCESSERR"), Global.AppTitle, MessageBoxButton.OK);
                    return false;
                }
                do
                {
                    Thread.Sleep(10);
                    System.Windows.Forms.Application.DoEvents();
                } while (File.Exists(filePath));
            }

            return true;
        }

        /// <summary>
        /// Works like _SecureDeleteFile but deletes the folder recursively, logs the folder name
        /// first, and waits until Directory.Exists turns false.
        /// </summary>
        bool _SecureDeleteFolder(string folder, TextLogger logger)
        {
            if (Directory.Exists(folder))
            {
                try
                {
                    logger.Log(string.Format("\nCleaning folder {0}. Please wait...", folder));
                    Directory.Delete(folder, true);
                }
                catch
                {
                    System.Windows.MessageBox.Show(Global.Strings("WRACCESSERR"), Global.AppTitle, MessageBoxButton.OK);
                    return false;
                }
                do
                {
                    Thread.Sleep(10);
                    System.Windows.Forms.Application.DoEvents();
                } while (Directory.Exists(folder));
            }
            return true;
        }

        /// <summary>
        /// Clean a old project output data.
        /// </summary>
        /// <param name="strExpProjectNum"></param>
        /// <returns></returns>
        public bool CleanExportPath(string strExpProjectNum, TextLogger logger, bool doNotDeleteVideoFolder)
        {
            // Trailing backslashes are trimmed and parts are joined with '/'. For example,
            // ExportPath "E:\" with suffix "2" gives "E:/sys2", and an empty suffix gives
            // "E:/sys".
            string strPath = Global.ExportPath.TrimEnd(new char[] { '\\' });
            // Deletion stops at the first failure and the remaining items are left in place. The
            // video folder survives when doNotDeleteVideoFolder is true.
            if (!_SecureDeleteFolder(string.Format("{0}/sys{1}", strPath, strExpProjectNum), logger)) return false;
            if (!_SecureDeleteFolder(string.Format("{0}/srcimg{1}", strPath, strExpProjectNum), logger)) return false;
            if (!_SecureDeleteFolder(string.Format("{0}/font{1}", strPath, strExpProjectNum), logger)) return false;
            if (!_SecureDeleteFolder(string.Format("{0}/vox{1}", strPath, strExpProjectNum), logger)) return false;
            if (!doNotDeleteVideoFolder) if (!_SecureDeleteFolder(string.Format("{0}/video{1}", strPath, strExpProjectNum), logger)) return false;
            

            // The loose files are removed only after every folder has been deleted successfully.
            if (!_SecureDeleteFile(string.Format("{0}/config{1}.ini", strPath, strExpProjectNum))) return false;
            if (!_SecureDeleteFile(string.Format("{0}/Project{1}.ssd", strPath, strExpProjectNum))) return false;
            if (!_SecureDeleteFile(string.Format("{0}/Res{1}.bin", strPath, strExpProjectNum))) return false;
            if (!_SecureDeleteFile(string.Format("{0}/Vox{1}.bin", strPath, strExpProjectNum))) return false;

            return true;
        }

        /// <summary>
        /// Logs the path and then creates it. Directory.CreateDirectory also creates missing parent
        /// folders and does nothing if the folder already exists.
        /// </summary>
        void _CreateFolder(string folder, TextLogger logger)
        {
            logger.Log(string.Format("\nCreating path: \"{0}\"", folder), 0, false);
            Directory.CreateDirectory(folder);
        }

        /// <summary>
        /// First checks that the export root is writable by way of the config file. If the file
        /// exists it is deleted; otherwise an empty one is created and deleted again. On success no
        /// config file is left behind, and on any failure the method returns false before creating
        /// folders.
        /// </summary>
        public bool CreateOutputPaths(string strExpProjectNum, TextLogger logger)
        {
            string strPath = Global.ExportPath.TrimEnd(new char[] { '\\' });

            string configFile = string.Format("{0}/config{1}.ini", strPath, strExpProjectNum);
            if (File.Exists(configFile))
            {
                try { File.Delete(configFile); }
                catch 
                {
                    System.Windows.MessageBox.Show(Global.Strings("WRACCESSERR"), Global.AppTitle);
                    return false;
                }
            }
            else
            {
                try
                {
                    TextWriter txtW = File.CreateText(configFile);
                    txtW.Close();
                    File.Delete(configFile);
                }
                catch
                {
                    System.Windows.MessageBox.Show(Global.Strings("WRACCESSERR"), Global.AppTitle);
                    return false;
                }
            }

            string sysPath   = string.Format("{0}/sys{1}", strPath, strExpProjectNum);
            string fontPath  = string.Format("{0}/font{1}", strPath, strExpProjectNum);
            string voicePath = string.Format("{0}/vox{1}", strPath, strExpProjectNum);
            string videoPath = string.Format("{0}/video{1}", strPath, strExpProjectNum);

            // The logger is cleared only after the write check has passed.
            logger.Clr();

            logger.Log(string.Format("\nCreating path: \"{0}\"", sysPath.Replace("/", "\\")), 0, false);
            Directory.CreateDirectory(sysPath);

            // sys<n> is always created. TFT70P adds srcimg, font, video and the voice tree; TFT28P
            // adds srcimg and font; TFT43P adds only the voice tree; any other resolution gets sys
            // alone.
            if (Settings.Default.Resolution == "TFT70P")
            {
                Directory.CreateDirectory(string.Format("{0}/srcimg{1}", strPath, strExpProjectNum));

                logger.Log(string.Format("\nCreating path: \"{0}\"", fontPath.Replace("/", "\\")), 0, false);
                Directory.CreateDirectory(fontPath);

                logger.Log(string.Format("\nCreating path: \"{0}\"", videoPath.Replace("/", "\\")), 0, false);
                Directory.CreateDirectory(videoPath);

                // Only the TFT70P branch converts the voice path to backslashes. For TFT43P the
                // base keeps '/' and gains '\' subfolders, and Windows accepts both separators.
                voicePath = voicePath.Replace("/", "\\");
            }
            if (Settings.Default.Resolution == "TFT28P")
            {
                Directory.CreateDirectory(string.Format("{0}/srcimg{1}", strPath, strExpProjectNum));

                logger.Log(string.Format("\nCreating path: \"{0}\"", fontPath.Replace("/", "\\")), 0, false);
                Directory.CreateDirectory(fontPath);
            }
            if (Settings.Default.Resolution == "TFT43P" || Settings.Default.Resolution == "TFT70P")
            {
                // Creates the voice base folder plus eight language folders, each with a SerMes
                // subfolder.
                _CreateFolder(voicePath, logger);

                _CreateFolder(string.Format("{0}\\voxen", voicePath), logger);
                _CreateFolder(string.Format("{0}\\voxen\\SerMes", voicePath), logger);

                _CreateFolder(string.Format("{0}\\voxit", voicePath), logger);
                _CreateFolder(string.Format("{0}\\voxit\\SerMes", voicePath), logger);

                _CreateFolder(string.Format("{0}\\voxfr", voicePath), logger);
                _CreateFolder(string.Format("{0}\\voxfr\\SerMes", voicePath), logger);

                _CreateFolder(string.Format("{0}\\voxde", voicePath), logger);
                _CreateFolder(string.Format("{0}\\voxde\\SerMes", voicePath), logger);

                _CreateFolder(string.Format("{0}\\voxur", voicePath), logger);
                _CreateFolder(string.Format("{0}\\voxur\\SerMes", voicePath), logger);

                _CreateFolder(string.Format("{0}\\voxes", voicePath), logger);
                _CreateFolder(string.Format("{0}\\voxes\\SerMes", voicePath), logger);

                _CreateFolder(string.Format("{0}\\voxpt", voicePath), logger);
                _CreateFolder(string.Format("{0}\\voxpt\\SerMes", voicePath), logger);

                _CreateFolder(string.Format("{0}\\voxcz", voicePath), logger);
                _CreateFolder(string.Format("{0}\\voxcz\\SerMes", voicePath), logger);
            }

            logger.Log("", 0, false);

            return true;
        }

        /// <summary>
        /// Writes the export INI file and returns its path. File.CreateText replaces any existing
        /// file. A [Head] section chosen by resolution comes first, followed by the sections that
        /// each screen component writes itself.
        /// </summary>
        public string WriteExportConfigFile(string strExpProjectNum)
        {
            // Passed to every WriteConfigFile call, so image references are written with an empty
            // folder prefix.
            const string globalImagesFolder = "";

            string strPath = Global.ExportPath.TrimEnd(new char[] { '\\' });

            string filePath = string.Format("{0}/config{1}.ini", strPath, strExpProjectNum);

            TextWriter txtW = File.CreateText(filePath);

            txtW.WriteLine("[Head]");
            // These signature strings are the same values that CheckImportProjType compares in a
            // project file's [Head] section.
            if (Settings.Default.Resolution == "TFT28P")
                txtW.WriteLine("Signature=TFT 2.8\"");
            else if (Settings.Default.Resolution == "TFT43P")
                txtW.WriteLine("Signature=TFT 4.3''");
            else txtW.WriteLine("Signature=TFT 7.0\"");
            
            txtW.WriteLine(string.Format("Version={0}", "6.2.0.1"));
            if (Settings.Default.Resolution == "TFT28P")
            {
                txtW.WriteLine(string.Format("Project Builder=VEG For TFT 2.8\" (Ver{0})", "6.2.0.1"));
                txtW.WriteLine("Model=TFT 2.8\" Rev0");
                txtW.WriteLine("Model Description=16bit-Color TFT-LCD Indicator (240x320)");
            }
            else if (Settings.Default.Resolution == "TFT43P")
            {
                txtW.WriteLine(string.Format("Project Builder=VEG For TFT 4.3'' (Ver{0})", "6.2.0.1"));
                txtW.WriteLine("Model=TFT 4.3'' Rev1");
                txtW.WriteLine("Model Description=32bit-Color TFT-LCD Indicator (400x272)");
            }
            else
            {
                txtW.WriteLine(string.Format("Project Builder=VEG For TFT 7.0\" (Ver{0})", "6.2.0.1"));
                txtW.WriteLine("Model=TFT 7.0\" Rev0");
                txtW.WriteLine("Model Description=32bit-Color TFT-LCD Indicator (800x480)");
            }

            // The date comes from DateTime.Today and the time from DateTime.Now. With "dd/M/yyyy"
            // the day is padded to two digits and the month is not, e.g. "05/3/2024 14:07:09".
            txtW.WriteLine(string.Format("Build TimeStamp={0:dd/M/yyyy} {1:HH:mm:ss}", DateTime.Today, DateTime.Now));
            txtW.WriteLine();

            // For 2.8" and 4.3" the main-options working mode is copied into Mode.WorkingMode43
            // before Mode.Export runs.
            if (Settings.Default.Resolution == "TFT28P" || Settings.Default.Resolution == "TFT43P")
            {
                this.groupMainScreen.Mode.WorkingMode43 = this.groupMainScreen.MainOptions.WorkingMode;
            }

            // Sections are written in a fixed order: mode, main options, main screen, then the
            // emergency screen only while its group is visible, and finally the floor table.
            this.groupMainScreen.Mode.Export(ref txtW);
            this.groupMainScreen.MainOptions.Export(ref txtW);
            this.groupMainScreen.WriteConfigFile(ref txtW, globalImagesFolder, "MainScreen");
            if (this.groupEmergencyScreen.Visibility == Visibility.Visible)
                this.groupEmergencyScreen.WriteConfigFile(ref txtW, globalImagesFolder, "EmergencyScreen");

            Global.FloorTable.WriteConfig(ref txtW, true);

            txtW.Close();

            return filePath;
        }

        #endregion

        #region Menu Export Project

        /// <summary>
        /// Combo index 0 means no suffix, and index n gives suffix "n". All controls are disabled
        /// while the export runs and re-enabled at the end, whatever the branch.
        /// </summary>
        private void btnExport_Click(object sender, RoutedEventArgs e)
        {
	        cboExpProjNum.IsEnabled = false;
	        string strExpProjectNum = "";
	        if (cboExpProjNum.SelectedIndex > 0)
		        strExpProjectNum = string.Format("{0}", cboExpProjNum.SelectedIndex);

	        bool old_BrowseBtnState = btnBrowse.IsEnabled;
	        EnableAllControls(false);

            // The first three characters of ExportPath give the drive root, e.g. "E:\". A null
            // DriveInfo skips every branch.
            DriveInfo drI = _TryMakeDriveInfo(Global.ExportPath.Substring(0, 3));
            if (Settings.Default.Resolution == "TFT70P")
            {
                // TFT70P also requires a FAT32 drive. It detects an earlier export through
                // graphics<n>.tar.bz2, while the other resolutions look for the sys<n> folder.
                if ((drI != null && CheckDriveAvailability(drI)) && CheckDriveFormat(drI, "FAT32"))
                {
                    string exportFile = string.Format("{0}\\graphics{1}.tar.bz2", Global.ExportPath.TrimEnd(new char[] { '\\' }), strExpProjectNum);
                    if (File.Exists(exportFile))
                    {
                        // Choosing Cancel leaves the existing export untouched and exports
                        // nothing.
                        if (System.Windows.MessageBox.Show(Global.Strings("OVERWRITEPRJ"), Global.AppTitle, MessageBoxButton.OKCancel) == MessageBoxResult.OK)
                        {
                            // Exporter exceptions are shown as an error box, so the code below
                            // still re-enables the controls.
                            try { TFT70.ExportProject(strExpProjectNum, this); }
                            catch (Exception ex)
                            {
                                System.Windows.MessageBox.Show(ex.Message, Global.AppTitle, MessageBoxButton.OK, MessageBoxImage.Error);
                            }
                        }
                    }
                    else
                    {
                        try { TFT70.ExportProject(strExpProjectNum, this); }
                        catch (Exception ex) 
                        {
                            System.Windows.MessageBox.Show(ex.Message, Global.AppTitle, MessageBoxButton.OK, MessageBoxImage.Error);
                        }
                    }
                }
            }
            else if (Settings.Default.Resolution == "TFT43P")
            {
                if (drI != null && CheckDriveAvailability(drI))
                {
                    if (Directory.Exists(string.Format("{0}\\sys{1}", Global.ExportPath.TrimEnd(new char[] { '\\' }), strExpProjectNum)))
                    {
                        if (System.Windows.MessageBox.Show(Global.Strings("OVERWRITEPRJ"), Global.AppTitle, MessageBoxButton.OKCancel) == MessageBoxResult.OK)
                        {
                            try { TFT43.ExportProject(strExpProjectNum, this); }
                            catch (Exception ex)
                            {
                                System.Windows.MessageBox.Show(ex.Message, Global.AppTitle, MessageBoxButton.OK, MessageBoxImage.Error);
                            }
                        }
                    }
                    else
                    {
                        try { TFT43.ExportProject(strExpProjectNum, this); }
                        catch (Exception ex)
                        {
                            System.Windows.MessageBox.Show(ex.Message, Global.AppTitle, MessageBoxButton.OK, MessageBoxImage.Error);
                        }
                    }
                }
            }
	        else if (Settings.Default.Resolution == "TFT28P" && drI != null && CheckDriveAvailability(drI))
            {
		        if (Directory.Exists(string.Format("{0}\\sys{1}", Global.ExportPath.TrimEnd(new char[] { '\\' }), strExpProjectNum)))
		        {
			        if (System.Windows.MessageBox.Show(Global.Strings("OVERWRITEPRJ"), Global.AppTitle, MessageBoxButton.OKCancel) == MessageBoxResult.OK)
			        {
                        try { TFT28.ExportProject(strExpProjectNum, this); }
                        catch (Exception ex)
                        {
                            System.Windows.MessageBox.Show(ex.Message, Global.AppTitle, MessageBoxButton.OK, MessageBoxImage.Error);
                        }
			        }
		        }
		        else
		        {
			        try { TFT28.ExportProject(strExpProjectNum, this); }
			        catch (Exception ex) 
                    {
                        System.Windows.MessageBox.Show(ex.Message, Global.AppTitle, MessageBoxButton.OK, MessageBoxImage.Error);
                    }
		        }
	        }

	        // The Browse button goes back to the state saved before export, because the drive
	        // selection handler keeps it disabled for removable drives.
	        EnableAllControls(true);
	        btnBrowse.IsEnabled = old_BrowseBtnState;

	        statusLabel.Text = string.Format("{0}{1}", Global.Strings("EXPORT_PATH"), Global.ExportPath);
        }

        /// <summary>
        /// Imports a 7" export: it unpacks the archives from ExportPath into AppRepository, copies
        /// the video folder there, and loads the project file from AppRepository. Each name gets
        /// the same numeric suffix as export when the combo index is above 0.
        /// </summary>
        void ImportProject70()
        {
	        txtExportInfo.Text = "";

	        string prjFilename = "Project.ssd";
	        string resFilename = "graphics.tar.bz2";
	        string imgFilename = "srcimg.tar.bz2";
	        string votFilename = "voicer.tar.bz2";
	        string vidFolder   = "video";

	        string strExpProjectNum;
	        if (cboExpProjNum.SelectedIndex > 0)
	        {
		        strExpProjectNum = string.Format("{0}", cboExpProjNum.SelectedIndex);
		        prjFilename = string.Format("Project{0}.ssd"  , strExpProjectNum);
		        resFilename = string.Format("graphics{0}.tar.bz2", strExpProjectNum);
		        imgFilename = string.Format("srcimg{0}.tar.bz2", strExpProjectNum);
		        votFilename = string.Format("voicer{0}.tar.bz2", strExpProjectNum);
		        vidFolder   = string.Format("video{0}", strExpProjectNum);
	        }

            // The project file is read from AppRepository, where the archives have just been
            // unpacked, not from ExportPath.
            string prjFilePath = string.Format("{0}\\{1}", Global.AppRepository.TrimEnd(new char[] { '/' }), prjFilename).Replace('/', '\\');
	        string resFilePath = string.Format("{0}\\{1}", Global.ExportPath.TrimEnd(new char[] { '\\' }), resFilename);
	        string imgFilePath = string.Format("{0}\\{1}", Global.ExportPath.TrimEnd(new char[] { '\\' }), imgFilename);
	        string votFilePath = string.Format("{0}\\{1}", Global.ExportPath.TrimEnd(new char[] { '\\' }), votFilename);
	        string vidPath     = string.Format("{0}\\{1}", Global.ExportPath.TrimEnd(new char[] { '\\' }), vidFolder);

	        // Both the graphics and voicer archives must exist. The srcimg archive and the video
	        // folder are optional.
	        if (File.Exists(resFilePath) && File.Exists(votFilePath))
	        {
		        txtExportInfo.Text = string.Format("{0}: {1}\\{2}", Global.Strings("IMPORTING"), Global.ExportPath, prjFilename);
		        txtExportInfo.Refresh();

		        // All archives unpack into the same repository folder, in the order graphics,
		        // voicer, srcimg.
		        Global.ExtractTarBz2FileInFolder(null, resFilePath, Global.AppRepository.Replace('/', '\\'), false);
		        Global.ExtractTarBz2FileInFolder(null, votFilePath, Global.AppRepository.Replace('/', '\\'), false);
                if (File.Exists(imgFilePath))
                    Global.ExtractTarBz2FileInFolder(null, imgFilePath, Global.AppRepository.Replace('/', '\\'), false);

		        if (Directory.Exists(vidPath))
		        {
			        // AppRepository and the folder name are joined without adding a separator.
			        string destVidFolder = string.Format("{0}{1}", Global.AppRepository, vidFolder);
			        if (Directory.Exists(destVidFolder))
			        {
				        // The old video folder is deleted so that files missing from the import do
				        // not linger. If deleting fails, File.Copy without overwrite throws for
				        // each file that is still present, and that file is skipped.
				        try { Directory.Delete(destVidFolder, true); }
                        catch { }
			        }
			        Directory.CreateDirectory(destVidFolder);
			        string[] vidFiles = Directory.GetFiles(vidPath);
			        foreach (string vidFile in vidFiles)
			        {
				        try { File.Copy(vidFile, string.Format("{0}\\{1}", destVidFolder, Path.GetFileName(vidFile))); }
				        catch { }
			        }
		        }

		        // A null result is treated as a failed load and clears the info text. An empty
		        // string sets a generic "(Imported Project)" title, and any other value is used as
		        // the project name in the title.
		        string loadResult = LoadProject(prjFilePath, false);
		        if (loadResult != null)
		        {
			        if (loadResult != "")
				        Title = string.Format("{0} - {1}.ssd", Global.AppTitle, loadResult);
			        else
				        Title = string.Format("{0} - (Imported Project)", Global.AppTitle);

			        txtExportInfo.Text = string.Format("{0}\\{1} {2}", Global.ExportPath, prjFilename, Global.Strings("IMPORT_DONE"));
			        m_ProjectFullPath = "";	// sarà il comando SAVE che dovrà rilevare la cosa e scrivere il file in export folder...
		        }
		        else txtExportInfo.Text = "";
	        }
	        else
	        {
                System.Windows.MessageBox.Show(string.Format("{0} {1}", prjFilename, Global.Strings("NOPRJ_N_FOUND")), Global.AppTitle, MessageBoxButton.OK, MessageBoxImage.Warning);
	        }
        }

        /// <summary>
        /// Chooses the importer from the project file in ExportPath. A missing file gives "TFT70P",
        /// because the 7" import works from archives. A header that cannot be read, or one with no
        /// signature, gives "TFT43P". For example, Signature=TFT 2.8" gives "TFT28P", "SSD1906" or
        /// "TFT 4.3''" gives "TFT43P", and any other signature gives "TFT70P".
        /// </summary>
        string CheckImportProjType()
        {
            string strExpProjectNum = "";
            if (cboExpProjNum.SelectedIndex > 0)
                strExpProjectNum = string.Format("{0}", cboExpProjNum.SelectedIndex);
             
            string prjFilePath = string.Format("{0}\\Project{1}.ssd", Global.ExportPath.TrimEnd(new char[] { '\\' }), strExpProjectNum);

            if (!File.Exists(prjFilePath)) return "TFT70P";

            using (TextReader txtR = File.OpenText(prjFilePath))
            {
                Dictionary<string, string> prjHeader = Global.ReadProjectFileSection(new StringBuilder(txtR.ReadToEnd()), "[Head]");
                if (prjHeader == null) return "TFT43P";
                // A header without a Signature key is treated the same as an empty signature.
                if (!prjHeader.ContainsKey("Signature") || prjHeader["Signature"] == null) return "TFT43P";
                if (prjHeader["Signature"] == "TFT 2.8\"") return "TFT28P";
                if (prjHeader["Signature"] == "SSD1906" || prjHeader["Signature"] == "TFT 4.3''") return "TFT43P";
                return "TFT70P";
            }
        }

        /// <summary>
        /// Returns without changing anything when _CanReplaceCurrentProject returns false. While
        /// importing, m_bLoadingProject makes SomeDocumentValueChanged and RedrawSelectedScreen
        /// return at once. Importer exceptions are swallowed, and both flags are reset afterwards.
        /// </summary>
        private void btnImport_Click(object sender, RoutedEventArgs e)
        {
	        if (!_CanReplaceCurrentProject()) return;

	        m_bLoadingProject = true;
	        m_IsImportingProject = true;

	        bool old_BrowseBtnState = btnBrowse.IsEnabled;
	        EnableAllControls(false);

            // The project type is decided from the file on disk, not from the current Resolution
            // setting.
            string projType = CheckImportProjType();

            if (projType == "TFT28P")
            {
                try { TFT28.ImportProject(this); } 
                catch { }
            }
            else if (projType == "TFT43P")
            {
                try { TFT43.ImportProject(this); } 
                catch { }
            }
            else
            {
                try { ImportProject70(); }
                catch { }
            }

	        m_IsImportingProject = false;

	        EnableAllControls(true);
	        btnBrowse.IsEnabled = old_BrowseBtnState;

	        m_bLoadingProject = false;
        }

        #endregion

        #region Combo Export Path - Export Folder Browser

        /// <summary>
        /// Remembers the index after the refill, so SelectionChanged can return to it when the user
        /// picks a drive that is not available.
        /// </summary>
        private void cboDrives_DropDownOpened(object sender, System.EventArgs e)
        {
	        // Drives plugged in since the last fill are listed now.
	        cboDrives.SelectedIndex = FillComboDrives();
	        m_PreviousDriveIndex = cboDrives.SelectedIndex;
        }

        /// <summary>
        /// The mouse wheel and the keyboard can change the selection without opening the drop-down,
        /// so the previous index is captured here as well.
        /// </summary>
        private void cboDrives_PreviewMouseWheel(object sender, System.Windows.Input.MouseWheelEventArgs e)
        {
	        m_PreviousDriveIndex = cboDrives.SelectedIndex;
        }

        private void cboDrives_KeyDown(object sender, System.Windows.Input.KeyEventArgs e)
        {
	        m_PreviousDriveIndex = cboDrives.SelectedIndex;
        }

        /// <summary>
        /// Accepts a newly selected drive only when it is available. Otherwise it puts back
        /// m_PreviousDriveIndex. Accepting a drive sets ExportPath to the drive root, so any
        /// subfolder chosen earlier is dropped.
        /// </summary>
        private void cboDrives_SelectionChanged(object sender, System.Windows.Controls.SelectionChangedEventArgs e)
        {
            // il task delle combo è che non ci devono essere fermi logici e/o drive che non siano pronti nel
            // cboDrive selezionato (floppies, cd, etc)
            if (cboDrives.SelectedItem is ComboDrivesItemTemplate)
            {
                string driveName = (cboDrives.SelectedItem as ComboDrivesItemTemplate).Description;
                // Keeps the last five characters of the label and strips the brackets, e.g. "Data
                // (E:\)" becomes "(E:\)" and then "E:\".
                driveName = driveName.Remove(0, driveName.Length - 5);
                driveName = driveName.TrimStart(new char[] { '(' });
                driveName = driveName.TrimEnd(new char[] { ')' });

                DriveInfo drI = _TryMakeDriveInfo(driveName);

                if (drI != null && CheckDriveAvailability(drI)) Global.ExportPath = driveName;
                else cboDrives.SelectedIndex = m_PreviousDriveIndex; // ripristino l'index del drive precedente...

                // The item is read again after a possible revert, so the Browse button follows the
                // drive that ends up selected and is disabled for removable drives.
                ComboDrivesItemTemplate selection = cboDrives.SelectedItem as ComboDrivesItemTemplate;
                statusLabel.Text = string.Format("{0}{1}", Global.Strings("EXPORT_PATH"), Global.ExportPath);

                if (selection.DriveType == ComboDrivesItemTemplate.DriveIconType.Removable) btnBrowse.IsEnabled = false;
                else btnBrowse.IsEnabled = true;
            }
        }

        /// <summary>
        /// Opens the folder browser at the root of the current export drive. A path containing a
        /// space is rejected with a warning. A path is accepted only when its first three
        /// characters match the current drive, e.g. "E:\out" while exporting to "E:\". A folder on
        /// another drive is ignored without any message.
        /// </summary>
        private void btnBrowse_Click(object sender, RoutedEventArgs e)
        {
            WndFolderBrowser foldBrowser = new WndFolderBrowser();
            foldBrowser.Title = Global.Strings("EXPORT_PATH");
            foldBrowser.ShowInTaskbar = false;
            var result = foldBrowser.ShowFolderTree(System.IO.Path.GetPathRoot(Global.ExportPath), this, Global.StringsManagerObject);
            if (result.HasValue && result.Value)
            {
                string path = foldBrowser.SelectedPath;

                if (path.IndexOf(' ') > -1)
                {
                    System.Windows.MessageBox.Show(Global.Strings("INVALIDPATH_NO_SPACES"), Global.AppTitle, MessageBoxButton.OK, MessageBoxImage.Warning);
                    return;
                }
                if (path.Substring(0, 3) == Global.ExportPath.Substring(0, 3))
                {
                    Global.ExportPath = path;
                    statusLabel.Text = string.Format("{0}{1}", Global.Strings("EXPORT_PATH"), Global.ExportPath);
                }
            }
        }

        #endregion

        #region Document Value Changed Event Handler

        /// <summary>
        /// Does nothing while a project is loading. Otherwise it appends "  (*)" to the title once
        /// and marks the document as modified. A null parameter stops here, after the modified
        /// mark.
        /// </summary>
        public void SomeDocumentValueChanged(TargetDisplayParameter par)
        {
            if (m_bLoadingProject) return;

            if (!Title.EndsWith("(*)")) Title = string.Format("{0}  (*)", Title);

            m_bDocModified = true;

            if (par == null) return;

            // vediamo se l'utente tenta di spegnere l'animazione corrente...
            // in questo caso provvediamo a stoppare e spegnere l'animazione e passare all'animazione (non ancora spenta/used) nella stessa scheda
            if (m_SelectedScreen.AnimatingRect != null && par.RelatedDisplayRect != null)
            {
                // This handles the user turning off Used on the rectangle that is animating now.
                // The search looks for the first rectangle that is still used and is an animated
                // image or analogue clock; the rectangle just turned off is excluded because its
                // Used is already false. When no match exists, First throws and the catch stops
                // the animation.
                if (par.PropertyName == TargetDisplayParameter.PropertyNames.Used && par.RelatedDisplayRect == m_SelectedScreen.AnimatingRect && !par.RelatedDisplayRect.Used)
                {
                    try
                    {
                        DisplayRect AnimatedRect = m_SelectedScreen.TargetDisplayParameters.First(
                            p => (p.RelatedDisplayRect is AnimatedImageDisplayRect || p.RelatedDisplayRect is AnalogueClock) && p.RelatedDisplayRect.Used).RelatedDisplayRect;

                        SwitchAnimationTo(AnimatedRect);
                        m_SelectedScreen.SelectedRect = AnimatedRect;
                        this.picImage_Click(null, null);
                    }
                    catch
                    {
                        this.btnStopAnimation_Click(null, null);
                    }
                }
            }

            // gestiamo il rinfresco delle coordinate...
            if (par.Parent != null && par.Parent.PropertyName == TargetDisplayParameter.PropertyNames.Coordinates)
                par.Parent.Value = "{REFRESH}";
        }

        #endregion

        #region Group MainScreen Event Handlers

        /// <summary>
        /// Exceptions from rebuilding the floor-table image index combos are swallowed, so a failed
        /// update leaves the combos as they were.
        /// </summary>
        private void groupMainParams_BackgroundImagesChanged()
        {
            try { UpdateFloorTableImageIndexesCombos(); }
            catch { }
        }

        /// <summary>
        /// Exceptions during toolbar synchronisation are swallowed.
        /// </summary>
        private void groupOfParams_ToolbarButtonsSynchNeeded(TargetDisplayParameter par)
        {
            try { SynchToolbarButtons(par); }
            catch { }
        }

        private void groupOfParams_SomeValueChanged(TargetDisplayParameter par)
        {
            SomeDocumentValueChanged(par);
        }

        #endregion

        #region Params Group Selection Change

        /// <summary>
        /// SelectionChanged is a bubbling routed event, so changes coming from combo boxes or grids
        /// inside the tabs reach this handler. Only events raised by a TabControl are acted on.
        /// </summary>
        private void tabParamsGroups_SelectionChanged(object sender, System.Windows.Controls.SelectionChangedEventArgs e)
        {
            if (!(e.OriginalSource is System.Windows.Controls.TabControl)) return;

            // The playlist of the screen being left stops showing its files
            btnStopPlayList_Click(null, null);

            // The newly selected tab picks the screen, and any unexpected tab falls back to the
            // main screen.
            if (e.AddedItems[0] == this.tabGroupMainScreen)
                m_SelectedScreen = this.groupMainScreen;
            else if (e.AddedItems[0] == this.tabGroupEmergencyScreen)
                m_SelectedScreen = this.groupEmergencyScreen;
            else m_SelectedScreen = this.groupMainScreen;

            #region Hidden Elements management (Show List)

            if (m_SelectedScreen != null)
            {
                // The hidden-states menu is bound to the list of the screen just selected, and the
                // screen is redrawn with drawing errors ignored.
                this.mnuRestoreHiddenStates.ItemsSource = m_SelectedScreen.HiddenLiftStates;
                SynchPlaylistControlButtons();
                try { m_SelectedScreen.DrawDisplay(); }
                catch (Exception)  { }
            }
            #endregion

        }

        /// <summary>
        /// Refreshes the emergency screen's grid items once, when m_NeedsGridItemsRefresh is set.
        /// The flag is cleared before the refresh, so a refresh that fails is not retried on the
        /// next focus.
        /// </summary>
        private void tabGroupEmergencyScreen_GotFocus(object sender, RoutedEventArgs e)
        {
            if (!m_NeedsGridItemsRefresh) return;

            if (this.groupEmergencyScreen != null)
            {
                m_NeedsGridItemsRefresh = false;
                try { this.groupEmergencyScreen.RefreshGridItems(); }
                catch (Exception) { }
            }
        }

        #endregion

        #region Redraw Selected Screen

        /// <summary>
        /// Skipped while a project is loading. When the Start Animation button is disabled, the
        /// screen is drawn without its animating rectangle; otherwise the full display is drawn.
        /// </summary>
        public void RedrawSelectedScreen()
        {
	        if (m_bLoadingProject) return;

	        if (m_SelectedScreen != null)
	        {
                if (this.btnStartAnimation.IsEnabled)
                    m_SelectedScreen.DrawDisplay();
                else
                    m_SelectedScreen.DrawDisplayWithout(this.m_SelectedScreen.AnimatingRect);
	        }

        }



        #endregion

	}
}
