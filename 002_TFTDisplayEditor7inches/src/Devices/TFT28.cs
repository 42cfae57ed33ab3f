/*
 * Builds the default main-screen layout for the TFT28 device, exports and imports its projects,
 * and converts between stored integers or combo box indexes and the working mode, menu language
 * and animation type enums. InitMainScreenGroup fills a ParametersGroup with a background, two
 * animated images, a logo and a floor text, all placed from Global default values. ExportProject
 * empties and recreates the numbered output folders, then writes images, fonts and a config file
 * while a TextLogger reports progress in the main window. It finishes by saving a copy of the
 * project there. ImportProject loads a numbered .ssd file back from that export folder. Each
 * converter falls back to the first entry on out-of-range input.
 */
using System;
using LordaLia.Wpf.Controls;
using System.Drawing;
using DisplayItem = LordaLia.Drawing.DisplayRects.DisplayItem;

namespace TFTDisplayEditor_7_inches.Devices
{
    public static class TFT28
    {
        public const string Name = "TFT28P";

        public static Rectangle LiftDirLimits
        {
            // The target resolution is shrunk by a 10-pixel margin on every side. For an 800x480
            // target the result is X=10, Y=10, Width=780, Height=460. A new Rectangle is built on
            // each read, so it follows the current resolution.
            get { return new Rectangle(10, 10, Global.TargetDisplayResolution.Width - 20, Global.TargetDisplayResolution.Height - 20); }
        }

        /// <summary>
        /// Sets up the main-screen group and then adds its rects in a fixed sequence: background,
        /// direction animation, state animation, customer logo and floor message.
        /// </summary>
        public static void InitMainScreenGroup(ParametersGroup groupMainScreen, MainWindow mainWnd)
        {
            
            // Init28 is called first, with the main window and its picImage control, before any
            // rect is added to the group.
            groupMainScreen.Init28(mainWnd, mainWnd.picImage, true, "");

            ParametersGroup grp = groupMainScreen;

            // --------------------------------------------------------------------------
            // INIT
            // --------------------------------------------------------------------------

            // create new rect of type DisplayItem.UserBackground
            grp.AddBackGroundRect(DisplayItem.UserBackground, new Rectangle(0, 0, Global.TargetDisplayResolution.Width, Global.TargetDisplayResolution.Height), 0, string.Format("COLOR:{0},{1},{2}", Color.AntiqueWhite.R, Color.AntiqueWhite.G, Color.AntiqueWhite.B), new string[] { "true", "0" });

            // --------------------------------------------------------------------------
            // ANIMATION LIFT_DIR
            // --------------------------------------------------------------------------

            string[] frames_dir = Global.DEFAULT_LIFT_DIR_FRAMES;

            // Each entry is prefixed with the startup image folder. The property builds a new array
            // on every read, so the default names stay unprefixed for the next call.
            for (int i = 0; i < frames_dir.Length; i++)
                frames_dir[i] = string.Format("{0}{1}", Global.StartupDirImgPath, frames_dir[i]);

            // The direction arrow is an animated rect placed at the LiftDirRect of the 0-degree,
            // style 0 defaults and tagged LiftUpDownArrow. It is fed the prefixed frame paths, and
            // its numeric arguments are passed through as given.
            grp.AddAnimatedImageRect(DisplayItem.LiftDir, -1, new Rectangle(Global.DefaultValues.Def0DegStyle0Values.LiftDirRect.X, Global.DefaultValues.Def0DegStyle0Values.LiftDirRect.Y, Global.DefaultValues.Def0DegStyle0Values.LiftDirRect.Width, Global.DefaultValues.Def0DegStyle0Values.LiftDirRect.Height), 2, 1, 1, 1, 300, frames_dir, true, true, "", "", "LiftUpDownArrow", null, null);

            // --------------------------------------------------------------------------
            // ANIMATION LIFT_STATE
            // --------------------------------------------------------------------------

            string[] frames_state_default = Global.DEFAULT_LIFT_STATE_FIRST_FRAMES;
            // The keys are used twice: translated for display names, and passed untranslated to
            // the LiftState rect.
            string[] frames_state_friendly_keys = Global.DEFAULT_LIFT_STATE_FRIENDLY_KEYS;

            // This array is sized from the key count, but the loop below indexes it by the frame
            // count. The key list must therefore be at least as long as the default frame list, or
            // the loop throws IndexOutOfRangeException.
            string[] state_frendly_names = new string[frames_state_friendly_keys.Length];
            // The prefixed paths go into a fresh array, so the default first-frame names
            // themselves are left unchanged.
            string[] frames_state = new string[frames_state_default.Length];

            for (int i = 0; i < frames_state_default.Length; i++)
            {
                // This is plain concatenation with no separator added. For example, a path
                // "img/state/" and a frame "s0.png" give "img/state/s0.png".
                frames_state[i] = string.Format("{0}{1}", Global.StartupStateImgPath, frames_state_default[i]);
                // Each key is looked up through Global.Strings to obtain its display name.
                state_frendly_names[i] = Global.Strings(frames_state_friendly_keys[i]);
            }

            // fss_code refers to the same array as the keys, not a copy, so the LiftState rect
            // receives the untranslated keys.
            string[] fss_code = frames_state_friendly_keys;

            // The state animation uses the first entry of the default LiftStateRects together with
            // the prefixed frames, and the keys are passed as the last argument.
            grp.AddAnimatedImageRect(DisplayItem.LiftState, 0, new Rectangle(Global.DefaultValues.Def0DegStyle0Values.LiftStateRects[0].X, Global.DefaultValues.Def0DegStyle0Values.LiftStateRects[0].Y, Global.DefaultValues.Def0DegStyle0Values.LiftStateRects[0].Width, Global.DefaultValues.Def0DegStyle0Values.LiftStateRects[0].Height), 7, 8, 0, 0, 1200, frames_state, true, true, "", "", "LiftState", null, null, fss_code);  

            // --------------------------------------------------------------------------
            // CUSTOMER LOGO
            // --------------------------------------------------------------------------

            grp.AddImageRect(DisplayItem.CustomerLogo, new Rectangle(Global.DefaultValues.Def0DegStyle0Values.LogoImageRect.X, Global.DefaultValues.Def0DegStyle0Values.LogoImageRect.Y, Global.DefaultValues.Def0DegStyle0Values.LogoImageRect.Width, Global.DefaultValues.Def0DegStyle0Values.LogoImageRect.Height), string.Format("{0}{1}", Global.StartupLogosImgPath, "logo.png"), false, true, "[RGB565.CustomerLogo]", "ID_Logo_Image", "CustomerLogo");

            // --------------------------------------------------------------------------
            // FLOOR MSG
            // --------------------------------------------------------------------------

            grp.AddTextRect(DisplayItem.FloorMessage, new Rectangle(Global.DefaultValues.Def0DegStyle0Values.FloorMsgRect.X, Global.DefaultValues.Def0DegStyle0Values.FloorMsgRect.Y, Global.DefaultValues.Def0DegStyle0Values.FloorMsgRect.Width, Global.DefaultValues.Def0DegStyle0Values.FloorMsgRect.Height), Global.DefaultValues.DefaultFloorFont, Global.DefaultValues.DefaultFloorFontColor("main"), Global.DefaultValues.DefaultFloorTextAlignment, new string[] { Global.DefaultValues.DefaultFloorText }, true, true, true, "[RGB565.FloorMsg]", "PreviewText", "ID_FloorMsg_", "FloorText", null);
        }

        /// <summary>
        /// Runs the whole export for project number strExportedProjectNum. Each normal return path,
        /// early or final, clears the wait cursor and ends the log.
        /// </summary>
        public static void ExportProject(string strExportedProjectNum, MainWindow mainWindow)
        {
            mainWindow._SetWaitCursor(true);

            TextLogger log = new TextLogger();
            log.SetLogTextBox(mainWindow.txtExportInfo);
            log.SetLogProgressBar(mainWindow.statusProgressBar);
            log.SetLogStatusLabel(mainWindow.statusLabel);

            // The logger is wired to the export text box, progress bar and status label. Its total
            // is the sum of image and font files counted in both screen groups plus the wav files
            // of the floor table and service messages.
            log.Init(
                mainWindow.groupMainScreen.CountTotalImagesToExport() +
                mainWindow.groupMainScreen.CountTotalFontFilesToExport() +
                mainWindow.groupEmergencyScreen.CountTotalImagesToExport() +
                mainWindow.groupEmergencyScreen.CountTotalFontFilesToExport() +
                Global.FloorTable.CountTotalWavsToExport() +
                Global.ServiceMessages.CountTotalWavsToExport()
            );

            // Trailing backslashes are removed so the separator added next is not doubled. For
            // example, ExportPath "C:\Out\" with number "2" gives images in "C:\Out/sys2/" and
            // fonts in "C:\Out/font2/".
            string strImgExportPath = Global.ExportPath.TrimEnd('\\');
            string imgExportPath = string.Format("{0}/sys{1}/", strImgExportPath, strExportedProjectNum);
            string fontExportPath = string.Format("{0}/font{1}/", strImgExportPath, strExportedProjectNum);

            //
            // Bisogna prima cancellare tutto quello che c'è nelle cartelle in esportazione
            // 
            if (!mainWindow.CleanExportPath(strExportedProjectNum, log, false))
            {
                // If the folders cannot be emptied, the log is cleared and closed and the cursor
                // restored, so nothing is written into them.
                log.Clr();
                log.EndLog();
                mainWindow._SetWaitCursor(false);
                return;
            }


            // Folder creation is the second gate before any file is written, and it uses the same
            // bail-out sequence as the cleanup.
            if (!mainWindow.CreateOutputPaths(strExportedProjectNum, log))
            {
                log.Clr();
                log.EndLog();
                mainWindow._SetWaitCursor(false);
                return;
            }


            // Images are written into the sys folder using the main screen's LCD rotation, and
            // font files go into the font folder.
            mainWindow.groupMainScreen.ExportImages(imgExportPath, mainWindow.groupMainScreen.Mode.LCDRotation, log);
            mainWindow.groupMainScreen.ExportFontFiles(fontExportPath, log);

            // --------------------------------------------------------
            log.Log("\n\nWriting configuration file");
            // A config error is reported both in the export log and in the global log, but it does
            // not stop the export, and the progress step below runs either way.
            try
            {
                mainWindow.WriteExportConfigFile(strExportedProjectNum);
            }
            catch (Exception ex)
            {
                log.Log(string.Format("\t {0} => {1}\n", "<< ERROR >>", "a problem occurred while esporting config.ini"));
                Global.Log(string.Format("Error exporting config.ini => {0}", ex.Message));
            }
            // --------------------------------------------------------

            log.IncrementProgress();

            // --------------------------------------------------------
            // salvo automaticamente il progetto nella cartella di export
            // --------------------------------------------------------
            try
            {
                // Any exception while saving the project copy is swallowed, so the export still
                // reaches Done.
                mainWindow.SaveProjectToExportPath(strExportedProjectNum);
            }
            catch { }
            // --------------------------------------------------------

            strImgExportPath = strImgExportPath.Replace('/', '\\');

            log.Log("\nDone.\n\n\n");
            // The progress bar's own Maximum is passed as the final value, so the bar ends full
            // whatever the running count reached.
            log.Log("", (int)mainWindow.statusProgressBar.Maximum, true);
            log.EndLog();

            mainWindow._SetWaitCursor(false);
        }

        /// <summary>
        /// Loads a project back from the export folder, picking the file from the project-number
        /// combo box.
        /// </summary>
        public static void ImportProject(MainWindow mainWindow)
        {
            mainWindow.txtExportInfo.Text = "";

            // require project.ssd
            string ssd = "Project.ssd";

            // Index 0, or -1 when nothing is selected, keeps Project.ssd, while index 3, for
            // example, gives Project3.ssd.
            if (mainWindow.cboExpProjNum.SelectedIndex > 0)
            {
                string selPrj = string.Format("{0}", mainWindow.cboExpProjNum.SelectedIndex);
                ssd = string.Format("Project{0}.ssd", selPrj);
            }

            // Trailing backslashes are trimmed before one is added, so "C:\Out\" and "C:\Out" both
            // give "C:\Out\Project.ssd".
            string filename = string.Format("{0}\\{1}", Global.ExportPath.TrimEnd('\\'), ssd);

            if (System.IO.File.Exists(filename))
            {
                mainWindow.txtExportInfo.Text = string.Format("{0}: {1}\\{2}", Global.Strings("IMPORTING"), Global.ExportPath, ssd);

                // Refresh is called right after the text is set, so the importing message can be
                // drawn before LoadProject runs.
                mainWindow.txtExportInfo.Refresh();

                string prjName = mainWindow.LoadProject(filename, false);

                // A null result leaves the title as it was and clears the info text. An empty name
                // gives the generic imported title, and any other name is shown with an .ssd
                // suffix.
                if (prjName != null)
                {
                    if (prjName != "")
                        mainWindow.Title = string.Format("{0} - {1}.ssd", Global.AppTitle, prjName);
                    else
                        mainWindow.Title = string.Format("{0} - (Imported Project)", Global.AppTitle);
                    mainWindow.txtExportInfo.Text = string.Format("{0}\\{1} {2}", Global.ExportPath, ssd, Global.Strings("IMPORT_DONE"));
                    // After a successful import the stored project path is set to empty.
                    mainWindow.setProjectFullPath("");
                }
                else
                    mainWindow.txtExportInfo.Text = "";
            }
            else
                System.Windows.MessageBox.Show(string.Format("{0} {1}", ssd, Global.Strings("NOPRJ_N_FOUND")), Global.AppTitle, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation);
        }

        /// <summary>
        /// Maps a stored integer from 0 to 13 onto a working mode, and any other value, negatives
        /// included, yields PROTOCOL_DEMO.
        /// </summary>
        public static DisplayRects.WorkingModes ValueToWorkingMode(int value)
        {
            switch (value)
            {
                case 0:
                    return DisplayRects.WorkingModes.PROTOCOL_DEMO;

                case 1:
                    return DisplayRects.WorkingModes.OP_MODE_1P;

                case 2:
                    return DisplayRects.WorkingModes.OP_MODE_BIN;

                case 3:
                    return DisplayRects.WorkingModes.OP_MODE_BNG;

                case 4:
                    return DisplayRects.WorkingModes.PROTOCOL_GRAY;

                case 5:
                    return DisplayRects.WorkingModes.OP_MODE_BCD;

                case 6:
                    return DisplayRects.WorkingModes.PROTOCOL_7_SEGS;

                case 7:
                    return DisplayRects.WorkingModes.PROTOCOL_SERIAL_VEGA;

                case 8:
                    return DisplayRects.WorkingModes.PROTOCOL_RS485_1;

                case 9:
                    return DisplayRects.WorkingModes.PROTOCOL_RS485_2;

                case 10:
                    return DisplayRects.WorkingModes.PROTOCOL_CAN_1;

                case 11:
                    return DisplayRects.WorkingModes.PROTOCOL_CAN_2;

                case 12:
                    return DisplayRects.WorkingModes.PROTOCOL_CAN_3;

                case 13:
                    return DisplayRects.WorkingModes.PROTOCOL_CAN_4;

                default:
                    return DisplayRects.WorkingModes.PROTOCOL_DEMO;
            }


        }

        /// <summary>
        /// Reverses ValueToWorkingMode for the 14 modes it produces. The three _S variants and any
        /// unlisted mode return 0, so OP_MODE_BIN_S, for example, becomes 0 and then comes back as
        /// PROTOCOL_DEMO.
        /// </summary>
        public static int WorkingModeToValue(DisplayRects.WorkingModes workMode)
        {
            switch (workMode)
            {
                case DisplayRects.WorkingModes.PROTOCOL_DEMO:
                    return 0;

                case DisplayRects.WorkingModes.OP_MODE_1P:
                    return 1;

                case DisplayRects.WorkingModes.OP_MODE_1P_S:
                    return 0;

                case DisplayRects.WorkingModes.OP_MODE_BIN:
                    return 2;

                case DisplayRects.WorkingModes.OP_MODE_BIN_S:
                    return 0;

                case DisplayRects.WorkingModes.OP_MODE_BNG:
                    return 3;

                case DisplayRects.WorkingModes.OP_MODE_BNG_S:
                    return 0;

                case DisplayRects.WorkingModes.PROTOCOL_GRAY:
                    return 4;

                case DisplayRects.WorkingModes.OP_MODE_BCD:
                    return 5;

                case DisplayRects.WorkingModes.PROTOCOL_7_SEGS:
                    return 6;

                case DisplayRects.WorkingModes.PROTOCOL_SERIAL_VEGA:
                    return 7;

                case DisplayRects.WorkingModes.PROTOCOL_RS485_1:
                    return 8;

                case DisplayRects.WorkingModes.PROTOCOL_RS485_2:
                    return 9;

                case DisplayRects.WorkingModes.PROTOCOL_CAN_1:
                    return 10;

                case DisplayRects.WorkingModes.PROTOCOL_CAN_2:
                    return 11;

                case DisplayRects.WorkingModes.PROTOCOL_CAN_3:
                    return 12;

                case DisplayRects.WorkingModes.PROTOCOL_CAN_4:
                    return 13;
            }

            return 0;
        }

        /// <summary>
        /// Maps the menu language combo index 0 to 5 onto En, It, De, Fr, Es and Pt in that order,
        /// and any other index gives En.
        /// </summary>
        public static DisplayRects.TargetLanguages MenuLangComboIndexToLanguage(int value)
        {
            switch (value)
            {
                case 0: return DisplayRects.TargetLanguages.En;
                case 1: return DisplayRects.TargetLanguages.It;
                case 2: return DisplayRects.TargetLanguages.De;
                case 3: return DisplayRects.TargetLanguages.Fr;
                case 4: return DisplayRects.TargetLanguages.Es;

                case 5: return DisplayRects.TargetLanguages.Pt;
            }

            return DisplayRects.TargetLanguages.En;
        }

        /// <summary>
        /// The reverse of MenuLangComboIndexToLanguage, where an unlisted language gives index 0,
        /// the En entry.
        /// </summary>
        public static int LanguageToMenuLangComboIndex(DisplayRects.TargetLanguages language)
        {
            switch (language)
            {
                case DisplayRects.TargetLanguages.En: return 0;
                case DisplayRects.TargetLanguages.It: return 1;
                case DisplayRects.TargetLanguages.De: return 2;
                case DisplayRects.TargetLanguages.Fr: return 3;
                case DisplayRects.TargetLanguages.Es: return 4;

                case DisplayRects.TargetLanguages.Pt: return 5;
            }

            return 0;
        }

        /// <summary>
        /// Combo indexes 0, 1 and 2 select None, Fluid and Blinking, and any other index gives
        /// None.
        /// </summary>
        public static DisplayRects.Image.AnimatedImageDisplayRect.AnimationTypes AnimationModeComboIndexToEnumValue(int value)
        {
            switch (value)
            {
                case 0: return DisplayRects.Image.AnimatedImageDisplayRect.AnimationTypes.None;
                case 1: return DisplayRects.Image.AnimatedImageDisplayRect.AnimationTypes.Fluid;
                case 2: return DisplayRects.Image.AnimatedImageDisplayRect.AnimationTypes.Blinking;
            }

            return DisplayRects.Image.AnimatedImageDisplayRect.AnimationTypes.None;
        }

        /// <summary>
        /// The reverse of AnimationModeComboIndexToEnumValue, where an unlisted value gives 0, the
        /// None entry.
        /// </summary>
        public static int AnimationModeEnumValueToComboIndex(DisplayRects.Image.AnimatedImageDisplayRect.AnimationTypes animationMode)
        {
            switch (animationMode)
            {
                case DisplayRects.Image.AnimatedImageDisplayRect.AnimationTypes.None: return 0;
                case DisplayRects.Image.AnimatedImageDisplayRect.AnimationTypes.Fluid: return 1;
                case DisplayRects.Image.AnimatedImageDisplayRect.AnimationTypes.Blinking: return 2;
            }

            return 0;
        }

    }
}
