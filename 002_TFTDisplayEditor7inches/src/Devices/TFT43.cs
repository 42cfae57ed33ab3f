/*
 * Sets up the default layout of a main display screen, exports a project into files for the target
 * device, imports a saved project, and converts between stored integers or combo box indices and
 * enum values. Setup fills a ParametersGroup with background, image, animated image and text
 * rects, taking geometry from Global.DefaultValues.Def0DegStyle0Values and file paths from the
 * Global startup folders. Export writes images, fonts and wav files under numbered sys and vox
 * folders of Global.ExportPath, writes the config file, packs the sys folder into a Res bin
 * archive with Resource_Gen.exe, then saves the project there. Import loads Project.ssd or a
 * numbered ProjectN.ssd from that same export folder.
 */
using System;
using System.Drawing;
using System.IO;
using System.Windows;
using System.Windows.Media;
using System.Windows.Shapes;
using System.Media;
using TFTDisplayEditor_7_inches.DisplayRects.Image;
using System.Diagnostics;
using TFTDisplayEditor_7_inches.DisplayRects.Text;
using TFTDisplayEditor_7_inches.DisplayRects;
using LordaLia.Wpf.Controls;
using LordaLia.Drawing.DisplayRects;
using LordaLia.Drawing.DisplayRects.Utilities;
using PixelFormat = System.Windows.Media.PixelFormat;
using Rectangle = System.Drawing.Rectangle;
using TextAlignments = LordaLia.Drawing.DisplayRects.TextDisplayRect.TextAlignments;

namespace TFTDisplayEditor_7_inches.Devices
{
    /// <summary>
    /// Holds no state of its own; every method reads or changes the MainWindow, ParametersGroup or
    /// Global members it is given or reaches statically.
    /// </summary>
    public static class TFT43
    {
        public const string Name = "TFT43P";

        /// <summary>
        /// Adds the main screen rects in a fixed sequence: three full-screen backgrounds, the
        /// direction animation, the floor, date and time texts, the state animation and its
        /// message, two logos, then the remaining info texts. Init43 runs first, before any rect is
        /// added, and binds the group to the window and its picImage preview. Fonts, colours and
        /// alignments come from Global.DefaultValues, with "main" passed wherever a colour or font
        /// is chosen per screen.
        /// </summary>
        public static void InitMainScreenGroup(ParametersGroup groupMainScreen, MainWindow mainWnd)
        {
            groupMainScreen.Init43(mainWnd, mainWnd.picImage,true,"");

            int i;

            // All three backgrounds span the full target resolution, so a 480x272 target gives
            // Rectangle(0, 0, 480, 272). The splash passes only its image path, while the default
            // user background also passes a bracketed RGB565 section, an ID and two trailing
            // strings.
            groupMainScreen.AddBackGroundRect(DisplayItem.SplashScreen,
                new Rectangle(0, 0, Global.TargetDisplayResolution.Width, Global.TargetDisplayResolution.Height),
                0, $"{Global.StartupBkImgPath}{Global.DEFAULT_SPLASH_SCREEN_IMAGE}");

            groupMainScreen.AddBackGroundRect(
                DisplayItem.DefaultUserBackground,
                new Rectangle(0, 0, Global.TargetDisplayResolution.Width, Global.TargetDisplayResolution.Height),
                0,
                $"{Global.StartupBkImgPath}{Global.DEFAULT_DEFAULT_USER_BK_IMAGE}",
                "[RGB565.DefaultUserBkGndImage]", "ID_DefaultUserBkGnd_Image", "0", "5");

            var strDefaultBkImage = $"{Global.StartupBkImgPath}{Global.DEFAULT_BACKGROUND_IMAGE}";
            // The user background passes MAX_USER_BK_IMAGES minus one, cast to short, as its third
            // argument; a maximum of 10 would pass 9. Its image is the default background, not a
            // user file.
            groupMainScreen.AddBackGroundRect(DisplayItem.UserBackground,
                new Rectangle(0, 0, Global.TargetDisplayResolution.Width, Global.TargetDisplayResolution.Height),
                    (short)(Global.MAX_USER_BK_IMAGES - 1),
                    strDefaultBkImage,
                "true", "0"
                );

            var frames = Global.DEFAULT_LIFT_DIR_FRAMES;
            // The path prefix is written into the new array that Global.DEFAULT_LIFT_DIR_FRAMES
            // builds on every read, so after this loop it holds full paths.
            for (i = 0; i < frames.Length; i++)
                frames[i] = $"{Global.StartupDirImgPath}{frames[i]}";
            // The direction animation passes index -1 where the state animation below passes 0.
            // Its rectangle is copied field by field out of LiftDirRect, so the group receives a
            // fresh Rectangle value.
            groupMainScreen.AddAnimatedImageRect(
                DisplayItem.LiftDir, -1, new Rectangle(
                    Global.DefaultValues.Def0DegStyle0Values.LiftDirRect.X,
                    Global.DefaultValues.Def0DegStyle0Values.LiftDirRect.Y,
                    Global.DefaultValues.Def0DegStyle0Values.LiftDirRect.Width,
                    Global.DefaultValues.Def0DegStyle0Values.LiftDirRect.Height
                ), 12, 5, 5, 3, 500, frames, true, true, "", "", "LiftUpDownArrow", null, null);

            // Every AddTextRect call has one shape: the rect from Def0DegStyle0Values, then font,
            // colour, alignment, an array of texts, three flags, a bracketed RGB565 section name
            // and three keys. The floor text is the only one here with all three flags true.
            groupMainScreen.AddTextRect(DisplayItem.FloorMessage, new Rectangle(
                    Global.DefaultValues.Def0DegStyle0Values.FloorMsgRect.X,
                    Global.DefaultValues.Def0DegStyle0Values.FloorMsgRect.Y,
                    Global.DefaultValues.Def0DegStyle0Values.FloorMsgRect.Width,
                    Global.DefaultValues.Def0DegStyle0Values.FloorMsgRect.Height
                ),
                Global.DefaultValues.DefaultFloorFont,
                Global.DefaultValues.DefaultFloorFontColor("main"),
                Global.DefaultValues.DefaultFloorTextAlignment,
                new[] { Global.DefaultValues.DefaultFloorText }, true, true, true,
                "[RGB565.FloorMsg]", "PreviewText", "ID_FloorMsg_", "FloorText");

            // The date rect is the only text rect here given null in place of a text array.
            groupMainScreen.AddTextRect(DisplayItem.DateMessage, new Rectangle(
                    Global.DefaultValues.Def0DegStyle0Values.DateMsgRect.X,
                    Global.DefaultValues.Def0DegStyle0Values.DateMsgRect.Y,
                    Global.DefaultValues.Def0DegStyle0Values.DateMsgRect.Width,
                    Global.DefaultValues.Def0DegStyle0Values.DateMsgRect.Height
                ),
                Global.DefaultValues.DefaultDateFont,
                Global.DefaultValues.DefaultDateFontColor("main"),
                Global.DefaultValues.DefaultDateTextAlignment,
                null, false, true, false, "[RGB565.DateMsg]", "PreviewText", "ID_DateMsg_", "DateText");

            // The time preview is the clock value at the moment this runs, formatted in 24-hour
            // HH:mm, so 2:05 PM gives "14:05"; nothing in this method updates it afterwards.
            groupMainScreen.AddTextRect(DisplayItem.TimeMessage, new Rectangle(
                    Global.DefaultValues.Def0DegStyle0Values.TimeMsgRect.X,
                    Global.DefaultValues.Def0DegStyle0Values.TimeMsgRect.Y,
                    Global.DefaultValues.Def0DegStyle0Values.TimeMsgRect.Width,
                    Global.DefaultValues.Def0DegStyle0Values.TimeMsgRect.Height
                ),
                Global.DefaultValues.DefaultTimeFont,
                Global.DefaultValues.DefaultTimeFontColor("main"),
                Global.DefaultValues.DefaultTimeTextAlignment,
                new[] { $"{DateTime.Now:HH:mm}" },
                false, true, true, "[RGB565.TimeMsg]", "PreviewText", "ID_TimeMsg_", "TimeText");

            // State images and captions are paired by index: strParam[i] is the startup state
            // folder plus the i-th first frame, and states[i] is the text Global.Strings returns
            // for the i-th friendly key.
            var firstFrames = Global.DEFAULT_LIFT_STATE_FIRST_FRAMES;
            var friednlyKeys = Global.DEFAULT_LIFT_STATE_FRIENDLY_KEYS;
            var states = new string[friednlyKeys.Length];
            var strParam = new string[firstFrames.Length];
            // The loop runs over firstFrames, so DEFAULT_LIFT_STATE_FRIENDLY_KEYS needs at least
            // as many entries or states[i] throws IndexOutOfRangeException; extra keys leave null
            // captions at the end of states.
            for (i = 0; i < firstFrames.Length; i++)
            {
                strParam[i] = $"{Global.StartupStateImgPath}{firstFrames[i]}";
                states[i] = Global.Strings(friednlyKeys[i]);
            }
            // One array is handed to both the state animation and the state message rect, so the
            // two rects see the same eleven keys in the same positions.
            string[] strMessages = new string[11] { "AlarmActiveText", "AlarmReceivedText", "EmergencyText", "ErrorText", "FireFightersText", "FullLoadText", "InitText", "MaintenanceText", "OutOfServiceText", "OverloadText", "ReservedText" };

            groupMainScreen.AddAnimatedImageRect(DisplayItem.LiftState, 0, new Rectangle(
                    Global.DefaultValues.Def0DegStyle0Values.LiftStateRects[0].X,
                    Global.DefaultValues.Def0DegStyle0Values.LiftStateRects[0].Y,
                    Global.DefaultValues.Def0DegStyle0Values.LiftStateRects[0].Width,
                    Global.DefaultValues.Def0DegStyle0Values.LiftStateRects[0].Height
                ), 10, 11, 0, 0, 200, strParam, true, true, "", "", "LiftState", null, null, strMessages);

            // Unlike the other text rects, the state message font is read through a call with
            // "main", and its preview key is ID_LiftStateMsg_Text0 rather than PreviewText. Its
            // texts are the translated captions built in the loop above.
            groupMainScreen.AddTextRect(DisplayItem.LiftStateMessage,
                new Rectangle(
                    Global.DefaultValues.Def0DegStyle0Values.LiftStateMsgRect.X,
                    Global.DefaultValues.Def0DegStyle0Values.LiftStateMsgRect.Y,
                    Global.DefaultValues.Def0DegStyle0Values.LiftStateMsgRect.Width,
                    Global.DefaultValues.Def0DegStyle0Values.LiftStateMsgRect.Height),
                Global.DefaultValues.DefaultLiftStateMessageFont("main"),
                Global.DefaultValues.DefaultLiftStateMessageFontColor("main"),
                Global.DefaultValues.DefaultLiftStateMessageTextAlignment,
                states, true, true, false, "[RGB565.LiftStateMsg]", "ID_LiftStateMsg_Text0", "ID_LiftStateMsg_", "LiftStateMsg", strMessages);


            // Both logos load fixed file names, CE.png here and logo.png below, from
            // StartupLogosImgPath.
            groupMainScreen.AddImageRect(DisplayItem.CELogo,
                new Rectangle(
                    Global.DefaultValues.Def0DegStyle0Values.CeImageRect.X,
                    Global.DefaultValues.Def0DegStyle0Values.CeImageRect.Y,
                    Global.DefaultValues.Def0DegStyle0Values.CeImageRect.Width,
                    Global.DefaultValues.Def0DegStyle0Values.CeImageRect.Height),
                $"{Global.StartupLogosImgPath}{"CE.png"}",
                false, true, "[RGB565.CELogo]", "ID_CE_Image", "CELogo");

            groupMainScreen.AddImageRect(DisplayItem.CustomerLogo,
                new Rectangle(
                    Global.DefaultValues.Def0DegStyle0Values.LogoImageRect.X,
                    Global.DefaultValues.Def0DegStyle0Values.LogoImageRect.Y,
                    Global.DefaultValues.Def0DegStyle0Values.LogoImageRect.Width,
                    Global.DefaultValues.Def0DegStyle0Values.LogoImageRect.Height),
                $"{Global.StartupLogosImgPath}{"logo.png"}",
                false, true, "[RGB565.CustomerLogo]", "ID_Logo_Image", "CustomerLogo");

            // The remaining info texts all use the flags false, true, true, except the serial
            // number, which ends in false. Each takes its single default string from
            // Global.DefaultValues.
            groupMainScreen.AddTextRect(DisplayItem.SerialNumber, new Rectangle(
                    Global.DefaultValues.Def0DegStyle0Values.SerialNumberRect.X,
                    Global.DefaultValues.Def0DegStyle0Values.SerialNumberRect.Y,
                    Global.DefaultValues.Def0DegStyle0Values.SerialNumberRect.Width,
                    Global.DefaultValues.Def0DegStyle0Values.SerialNumberRect.Height),
                Global.DefaultValues.DefaultSerialNumFont,
                Global.DefaultValues.DefaultSerialNumFontColor("main"),
                Global.DefaultValues.DefaultSerialNumTextAlignment,
                new[] { Global.DefaultValues.DefaultSerialNumText },
                false, true, false, "[RGB565.SerialNumberMsg]", "PreviewText", "ID_SerialNumberMsg_", "SerialNumber");

            groupMainScreen.AddTextRect(DisplayItem.Capacity, new Rectangle(
                    Global.DefaultValues.Def0DegStyle0Values.CapacityMsgRect.X,
                    Global.DefaultValues.Def0DegStyle0Values.CapacityMsgRect.Y,
                    Global.DefaultValues.Def0DegStyle0Values.CapacityMsgRect.Width,
                    Global.DefaultValues.Def0DegStyle0Values.CapacityMsgRect.Height),
                Global.DefaultValues.DefaultCapacityFont,
                Global.DefaultValues.DefaultCapacityFontColor("main"),
                Global.DefaultValues.DefaultCapacityTextAlignment,
                new[] { Global.DefaultValues.DefaultCapacityText },
                false, true, true, "[RGB565.CapacityMsg]", "PreviewText", "ID_CapacityMsg_", "Capacity");

            groupMainScreen.AddTextRect(DisplayItem.Persons, new Rectangle(
                    Global.DefaultValues.Def0DegStyle0Values.PersonsMsgRect.X,
                    Global.DefaultValues.Def0DegStyle0Values.PersonsMsgRect.Y,
                    Global.DefaultValues.Def0DegStyle0Values.PersonsMsgRect.Width,
                    Global.DefaultValues.Def0DegStyle0Values.PersonsMsgRect.Height
                ),
                Global.DefaultValues.DefaultPersonsFont,
                Global.DefaultValues.DefaultPersonsFontColor("main"),
                Global.DefaultValues.DefaultPersonsTextAlignment,
                new[] { Global.DefaultValues.DefaultPersonsText },
                false, true, true, "[RGB565.PersonsMsg]", "PreviewText", "ID_PersonsMsg_", "Persons");

            groupMainScreen.AddTextRect(DisplayItem.CeMessage, new Rectangle(
                    Global.DefaultValues.Def0DegStyle0Values.CeTextRect.X,
                    Global.DefaultValues.Def0DegStyle0Values.CeTextRect.Y,
                    Global.DefaultValues.Def0DegStyle0Values.CeTextRect.Width,
                    Global.DefaultValues.Def0DegStyle0Values.CeTextRect.Height),
                Global.DefaultValues.DefaultCeMessageFont,
                Global.DefaultValues.DefaultCeMessageFontColor("main"),
                Global.DefaultValues.DefaultCeMessageTextAlignment,
                new[] { Global.DefaultValues.DefaultCeMessageText },
                false, true, true, "[RGB565.CeMsg]", "PreviewText", "ID_CeMsg_", "CEText");

            groupMainScreen.AddTextRect(DisplayItem.BuildYear, new Rectangle(
                    Global.DefaultValues.Def0DegStyle0Values.BuildYearMsgRect.X,
                    Global.DefaultValues.Def0DegStyle0Values.BuildYearMsgRect.Y,
                    Global.DefaultValues.Def0DegStyle0Values.BuildYearMsgRect.Width,
                    Global.DefaultValues.Def0DegStyle0Values.BuildYearMsgRect.Height),
                Global.DefaultValues.DefaultBuildYearMessageFont,
                Global.DefaultValues.DefaultBuildYearMessageFontColor("main"),
                Global.DefaultValues.DefaultBuildYearMessageTextAlignment,
                new[] { Global.DefaultValues.DefaultBuildYearMessageText },
                false, true, true, "[RGB565.BuildYearMsg]", "PreviewText", "ID_BuildYearMsg_", "BuildYearText");

            groupMainScreen.AddTextRect(DisplayItem.Brand, new Rectangle(
                    Global.DefaultValues.Def0DegStyle0Values.BrandMsgRect.X,
                    Global.DefaultValues.Def0DegStyle0Values.BrandMsgRect.Y,
                    Global.DefaultValues.Def0DegStyle0Values.BrandMsgRect.Width,
                    Global.DefaultValues.Def0DegStyle0Values.BrandMsgRect.Height),
                Global.DefaultValues.DefaultBrandMessageFont,
                Global.DefaultValues.DefaultBrandMessageFontColor("main"),
                Global.DefaultValues.DefaultBrandMessageTextAlignment,
                new[] { Global.DefaultValues.DefaultBrandMessageText },
                false, true, true, "[RGB565.BrandMsg]", "PreviewText", "ID_BrandMsg_", "BrandText");

            groupMainScreen.AddTextRect(DisplayItem.Temperature, new Rectangle(
                    Global.DefaultValues.Def0DegStyle0Values.TemperatureMsgRect.X,
                    Global.DefaultValues.Def0DegStyle0Values.TemperatureMsgRect.Y,
                    Global.DefaultValues.Def0DegStyle0Values.TemperatureMsgRect.Width,
                    Global.DefaultValues.Def0DegStyle0Values.TemperatureMsgRect.Height),
                Global.DefaultValues.DefaultTempFont,
                Global.DefaultValues.DefaultTempFontColor("main"),
                Global.DefaultValues.DefaultTempTextAlignment,
                new[] { Global.DefaultValues.DefaultTempText },
                false, true, true, "[RGB565.TemperatureMsg]", "PreviewText", "ID_TemperatureMsg_", "Temperature");

            groupMainScreen.AddTextRect(DisplayItem.JollyMessage, new Rectangle(
                    Global.DefaultValues.Def0DegStyle0Values.JollyMsgRect.X,
                    Global.DefaultValues.Def0DegStyle0Values.JollyMsgRect.Y,
                    Global.DefaultValues.Def0DegStyle0Values.JollyMsgRect.Width,
                    Global.DefaultValues.Def0DegStyle0Values.JollyMsgRect.Height),
                Global.DefaultValues.DefaultJollyMsgFont,
                Global.DefaultValues.DefaultJollyMsgFontColor("main"),
                Global.DefaultValues.DefaultJollyMsgTextAlignment,
                new[] { Global.DefaultValues.DefaultJollyMsgText },
                false, true, true, "[RGB565.JollyMsg]", "PreviewText", "ID_JollyMsg_", "JollyText");

            // The console text is built after all main screen rects exist. It uses the JollyMessage
            // item with IDX.Unused and is not added to the group.
            Global.ConsolleText = new GenericText(DisplayItem.JollyMessage, IDX.Unused, false, "", "", "", -1, true);
            // The console font is regular Arial sized in pixel units, so its height does not
            // follow the system DPI; Math.Round(18.0) leaves the size at 18.
            Global.ConsolleText.SetFont(new System.Drawing.Font("Arial", (float)Math.Round(18.0), System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel));
        }

        /// <summary>
        /// Runs the export on the calling thread in this order: progress setup, folder cleaning and
        /// creation, main screen images and fonts, floor and service wavs, the config file, the
        /// Resource_Gen.exe archive, then the project save. strExportedProjectNum is pasted as text
        /// into every folder and file name, so "2" gives sys2, vox2 and Res2.bin, and an empty
        /// string gives sys, vox and Res.bin.
        /// </summary>
        public static void ExportProject(string strExportedProjectNum, MainWindow mainWindow)
        {
            // The wait cursor is set before any work and is reset on both the early return and the
            // normal end.
            mainWindow._SetWaitCursor(true);
            var installedFontsCount = LordaLia.Drawing.DisplayRects.Utilities.Utilities.InstalledFontsCount;
            var log = new TextLogger();
            // The logger is bound to the window's text box, progress bar and status label before
            // Init, so all later messages and progress go to those controls.
            log.SetLogTextBox(mainWindow.txtExportInfo);
            log.SetLogProgressBar(mainWindow.statusProgressBar);
            log.SetLogStatusLabel(mainWindow.statusLabel);
            // The progress total adds the images and font files of both screen groups, the wavs of
            // the floor table and service messages, and the installed font count. The closing log
            // call fills the bar to its maximum whatever was counted.
            log.Init(mainWindow.groupMainScreen.CountTotalImagesToExport() + mainWindow.groupMainScreen.CountTotalFontFilesToExport()
                + mainWindow.groupEmergencyScreen.CountTotalImagesToExport() + mainWindow.groupEmergencyScreen.CountTotalFontFilesToExport()
                + Global.FloorTable.CountTotalWavsToExport() + Global.ServiceMessages.CountTotalWavsToExport() + installedFontsCount);

            // Trailing backslashes are trimmed before "/sys" is appended, so an export path
            // "D:\Out\" with number 2 gives "D:\Out/sys2/" and "D:\Out/vox2/"; Windows accepts the
            // mixed separators.
            var exportedPath = Global.ExportPath.TrimEnd('\\');
            var resFilesPath = $"{exportedPath}/sys{strExportedProjectNum}/";
            var fontPath = resFilesPath;
            var wavsFilesPath = $"{exportedPath}/vox{strExportedProjectNum}/";
            // The || short-circuits, so CreateOutputPaths is only called after CleanExportPath
            // succeeds. If either fails, the log is cleared and ended, the cursor restored, and
            // nothing is written.
            if (!mainWindow.CleanExportPath(strExportedProjectNum, log, false) || !mainWindow.CreateOutputPaths(strExportedProjectNum, log))
            {
                log.Clr();
                log.EndLog();
                mainWindow._SetWaitCursor(false);
                return;
            }

            // Images are written for the LCD rotation of the main group's mode. Fonts go into the
            // same sys folder as the images because fontPath equals resFilesPath, and both wav
            // tables write into the shared vox folder.
            mainWindow.groupMainScreen.ExportImages(resFilesPath, mainWindow.groupMainScreen.Mode.LCDRotation, log);
            mainWindow.groupMainScreen.ExportFontFiles(fontPath, log);
            Global.FloorTable.ExportWavs(wavsFilesPath, log, true);
            Global.ServiceMessages.ExportWavs(wavsFilesPath, log, true);

            log.Log("\n\nWriting configuration file");
            // A failure writing the config file is reported in the export log and in Global.Log,
            // and export continues; the progress step is counted in either case.
            try { mainWindow.WriteExportConfigFile(strExportedProjectNum); } catch (Exception ex) { log.Log($"\t << ERROR >> => a problem occurred while esporting config.ini\n"); Global.Log($"Error exporting config.ini => {ex.Message}"); }
            log.IncrementProgress();

            log.Log($"\nCompressing images and fonts to Res{strExportedProjectNum}.bin");

            // Call resource_Gen.exe
            var p = new System.Diagnostics.Process();
            // The sys folder is passed with its trailing slash removed and all slashes turned to
            // backslashes, so "D:\Out/sys2/" becomes "D:\Out\sys2" and the archive goes to
            // "D:\Out\Res2.bin". Both paths are quoted so spaces in them survive as single
            // arguments.
            p.StartInfo.Arguments = $"-b -q -D \"{resFilesPath.TrimEnd('/').Replace('/', '\\')}\" \"{exportedPath}\\Res{strExportedProjectNum}.bin\"";
            p.StartInfo.FileName = $"{Global.AppPath}Resource_Gen.exe";
            p.StartInfo.WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden;
            p.Start();
            // WaitForExit blocks until the tool ends, so the project save and the closing log
            // lines run only after Resource_Gen.exe has exited.
            p.WaitForExit();

            try { mainWindow.SaveProjectToExportPath(strExportedProjectNum); } catch { }
            exportedPath = exportedPath.Replace('/', '\\');
            log.Log("\nDone.\n\n\n");
            // An empty message with the progress bar's maximum sets the bar to full before the log
            // is ended.
            log.Log("", (int)mainWindow.statusProgressBar.Maximum, true);
            log.EndLog();
            mainWindow._SetWaitCursor(false);
        }

        /// <summary>
        /// Picks the project file from the export number combo box, loads it from Global.ExportPath
        /// if it exists, and reports the result in the export info box and the window title. The
        /// info box is emptied first, so it stays empty when no file is found or the load returns
        /// null.
        /// </summary>
        public static void ImportProject(MainWindow mainWindow)
        {
            mainWindow.txtExportInfo.Text = "";

            var strTargetProject = "Project.ssd";
            // Combo index 0, or -1 with nothing selected, keeps Project.ssd; any higher index is
            // put into the name, so index 3 gives Project3.ssd.
            if (mainWindow.cboExpProjNum.SelectedIndex > 0)
            {
                var i = $"{mainWindow.cboExpProjNum.SelectedIndex}";
                strTargetProject = $"Project{i}.ssd";
            }

            // The export path is trimmed of trailing backslashes before one is added, so "D:\Out\"
            // and "D:\Out" both give "D:\Out\Project3.ssd".
            var strProject = $"{Global.ExportPath.TrimEnd('\\')}\\{strTargetProject}";
            if (File.Exists(strProject))
            {
                mainWindow.txtExportInfo.Text = $"{Global.Strings("IMPORTING")}: {Global.ExportPath}\\{strTargetProject}";
                mainWindow.txtExportInfo.Refresh();

                // A null result is treated as a failed load and only clears the info box. An empty
                // result titles the window "(Imported Project)", any other result is shown as that
                // name plus ".ssd", and setProjectFullPath then receives an empty path.
                var result = mainWindow.LoadProject(strProject, false);
                if (result != null)
                {
                    mainWindow.Title = result != "" ? $"{Global.AppTitle} - {result}.ssd" : $"{Global.AppTitle} - (Imported Project)";
                    mainWindow.txtExportInfo.Text = $"{Global.ExportPath}\\{strTargetProject} {Global.Strings("IMPORT_DONE")}";
                    mainWindow.setProjectFullPath("");
                }
                else
                {
                    mainWindow.txtExportInfo.Text = "";
                }
            }
            else
            {
                // A missing project file only produces a warning box naming the file; nothing is
                // loaded and the window title is left as it was.
                MessageBox.Show($"{strTargetProject} {Global.Strings("NOPRJ_N_FOUND")}", Global.AppTitle, MessageBoxButton.OK, MessageBoxImage.Warning);
            }
        }

        /// <summary>
        /// Maps a stored integer to a working mode; 0 to 26 each have their own mode, and anything
        /// else, such as 27 or -1, falls back to PROTOCOL_DEMO. The numbering must match
        /// WorkingModeToValue for stored values to load back as the same mode.
        /// </summary>
        public static WorkingModes ValueToWorkingMode(int value)
        {
            switch (value)
            {
                case 0: return WorkingModes.PROTOCOL_DEMO;

                case 1: return WorkingModes.OP_MODE_1P;
                case 2: return WorkingModes.OP_MODE_1P_S;
                case 3: return WorkingModes.OP_MODE_BIN;
                case 4: return WorkingModes.OP_MODE_BIN_S;
                case 5: return WorkingModes.OP_MODE_BNG;
                case 6: return WorkingModes.OP_MODE_BNG_S;
                case 7: return WorkingModes.OP_MODE_BCD;
                case 8: return WorkingModes.OP_MODE_BCD_S;

                case 9: return WorkingModes.PROTOCOL_GRAY_VEGA;
                case 10: return WorkingModes.PROTOCOL_GRAY_VEGA_S;
                case 11: return WorkingModes.PROTOCOL_GRAY_4_BITS;
                case 12: return WorkingModes.PROTOCOL_GRAY_5_BITS;
                case 13: return WorkingModes.PROTOCOL_RS485_1;
                case 14: return WorkingModes.PROTOCOL_SERIAL_V;
                case 15: return WorkingModes.PROTOCOL_SERIAL_K;
                case 16: return WorkingModes.PROTOCOL_SERIAL_N;
                case 17: return WorkingModes.PROTOCOL_CAN_W;
                case 18: return WorkingModes.PROTOCOL_CAN_N;
                case 19: return WorkingModes.PROTOCOL_CAN_A;
                case 20: return WorkingModes.PROTOCOL_7_SEGS;
                case 21: return WorkingModes.PROTOCOL_AUT_NO;
                case 22: return WorkingModes.PROTOCOL_AUT_NC;
                case 23: return WorkingModes.PROTOCOL_SERIAL_M;
                case 24: return WorkingModes.PROTOCOL_CAN_MV;
                case 25: return WorkingModes.PROTOCOL_CAN_AC;
                case 26: return WorkingModes.PROTOCOL_SERIAL_KWA;

                default: return WorkingModes.PROTOCOL_DEMO;
            }
        }

        /// <summary>
        /// Inverse of ValueToWorkingMode for the 27 listed modes. Any unlisted mode gives 11, which
        /// ValueToWorkingMode reads back as PROTOCOL_GRAY_4_BITS, not PROTOCOL_DEMO.
        /// </summary>
        public static int WorkingModeToValue(WorkingModes workMode)
        {
            switch (workMode)
            {
                case WorkingModes.PROTOCOL_DEMO: return 0;

                case WorkingModes.OP_MODE_1P: return 1;
                case WorkingModes.OP_MODE_1P_S: return 2;
                case WorkingModes.OP_MODE_BIN: return 3;
                case WorkingModes.OP_MODE_BIN_S: return 4;
                case WorkingModes.OP_MODE_BNG: return 5;
                case WorkingModes.OP_MODE_BNG_S: return 6;
                case WorkingModes.OP_MODE_BCD: return 7;
                case WorkingModes.OP_MODE_BCD_S: return 8;

                case WorkingModes.PROTOCOL_GRAY_VEGA: return 9;
                case WorkingModes.PROTOCOL_GRAY_VEGA_S: return 10;
                case WorkingModes.PROTOCOL_GRAY_4_BITS: return 11;
                case WorkingModes.PROTOCOL_GRAY_5_BITS: return 12;
                case WorkingModes.PROTOCOL_RS485_1: return 13;
                case WorkingModes.PROTOCOL_SERIAL_V: return 14;
                case WorkingModes.PROTOCOL_SERIAL_K: return 15;
                case WorkingModes.PROTOCOL_SERIAL_N: return 16;
                case WorkingModes.PROTOCOL_CAN_W: return 17;
                case WorkingModes.PROTOCOL_CAN_N: return 18;
                case WorkingModes.PROTOCOL_CAN_A: return 19;
                case WorkingModes.PROTOCOL_7_SEGS: return 20;
                case WorkingModes.PROTOCOL_AUT_NO: return 21;
                case WorkingModes.PROTOCOL_AUT_NC: return 22;
                case WorkingModes.PROTOCOL_SERIAL_M: return 23;
                case WorkingModes.PROTOCOL_CAN_MV: return 24;
                case WorkingModes.PROTOCOL_CAN_AC: return 25;
                case WorkingModes.PROTOCOL_SERIAL_KWA: return 26;
                default: return 11;
            }
        }

        /// <summary>
        /// Maps the menu language combo index to a language; indices 0 to 7 follow the order En,
        /// It, Fr, De, Ru, Es, Pt, Cz, so the combo box items must be listed in that order. Any
        /// other index, including -1 with nothing selected, gives En.
        /// </summary>
        public static TargetLanguages MenuLangComboIndexToLanguage(int value)
        {
            switch (value)
            {
                case 0: return TargetLanguages.En;
                case 1: return TargetLanguages.It;
                case 2: return TargetLanguages.Fr;
                case 3: return TargetLanguages.De;
                case 4: return TargetLanguages.Ru;
                case 5: return TargetLanguages.Es;
                case 6: return TargetLanguages.Pt;
                case 7: return TargetLanguages.Cz;

                default: return TargetLanguages.En;
            }
        }

        /// <summary>
        /// Inverse of MenuLangComboIndexToLanguage; any language not listed selects index 0, the En
        /// entry.
        /// </summary>
        public static int LanguageToMenuLangComboIndex(TargetLanguages language)
        {
            switch (language)
            {
                case TargetLanguages.En: return 0;
                case TargetLanguages.It: return 1;
                case TargetLanguages.Fr: return 2;
                case TargetLanguages.De: return 3;
                case TargetLanguages.Ru: return 4;
                case TargetLanguages.Es: return 5;
                case TargetLanguages.Pt: return 6;
                case TargetLanguages.Cz: return 7;

                default: return 0;
            }
        }

        /// <summary>
        /// Maps the animation combo index to an animation type in the order None, Frames, Fluid,
        /// Blinking; indices outside 0 to 3 give None.
        /// </summary>
        public static AnimatedImageDisplayRect.AnimationTypes AnimationModeComboIndexToEnumValue(int value)
        {
            switch (value)
            {
                case 0: return AnimatedImageDisplayRect.AnimationTypes.None;
                case 1: return AnimatedImageDisplayRect.AnimationTypes.Frames;
                case 2: return AnimatedImageDisplayRect.AnimationTypes.Fluid;
                case 3: return AnimatedImageDisplayRect.AnimationTypes.Blinking;

                default: return AnimatedImageDisplayRect.AnimationTypes.None;
            }
        }

        /// <summary>
        /// Inverse of AnimationModeComboIndexToEnumValue; an unlisted animation type selects index
        /// 0, which reads back as None.
        /// </summary>
        public static int AnimationModeEnumValueToComboIndex(AnimatedImageDisplayRect.AnimationTypes animationMode)
        {
            switch (animationMode)
            {
                case AnimatedImageDisplayRect.AnimationTypes.None: return 0;
                case AnimatedImageDisplayRect.AnimationTypes.Frames: return 1;
                case AnimatedImageDisplayRect.AnimationTypes.Fluid: return 2;
                case AnimatedImageDisplayRect.AnimationTypes.Blinking: return 3;

                default: return 0;
            }
        }
    }
}
