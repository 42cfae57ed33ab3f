/*
 * Holds the editor's process-wide state and helpers in one static class. The panel chosen in
 * Properties.Settings.Default.Resolution drives the display size, pixel pitch, default image
 * folders, file name sets and combo mappings, and most of these are re-read from that setting on
 * every access, while the current rotated resolution is kept in a field. InitData must run first
 * at startup: it picks the UI language, loads strings, creates the repository folders under the
 * local application data folder, names the log file, initializes the display-rect library and
 * builds the floor table and service message list. SwitchDisplayResolution and RotateDisplayRes
 * later rebuild the shared resolution, the UI layout and those lists when the device or rotation
 * changes. The other helpers parse project file sections, copy audio files between project and
 * repository folders, and pack or unpack zip and tar.bz2 archives.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Drawing;
using LordaLia.Drawing.DisplayRects;

using LocLanguages = LordaLia.Wpf.Controls.Localization.Languages;
using LordaLia.Wpf.Controls;
using LordaLia.Wpf.Controls.Localization;
using ICSharpCode.SharpZipLib.Zip;
using ICSharpCode.SharpZipLib.Core;
using ICSharpCode.SharpZipLib.BZip2;
using ICSharpCode.SharpZipLib.Tar;

namespace TFTDisplayEditor_7_inches
{
    internal static class Global
    {
        /// <summary>
        /// Shown in every AppTitle, so it is also part of the prefix that
        /// ExtractProjectNameFromTitle cuts off; StringVersion2NumericVersion would turn it into
        /// 6201.
        /// </summary>
        public const string APP_VERSION = "6.2.0.1";

        /// <summary>
        /// Opens the log file, writes one timestamped line and closes it again on every call. The
        /// path depends on AppRepository and g_LogFileName, so the Logs folder must already exist;
        /// InitData creates it and sets the final file name before its first call.
        /// </summary>
        public static void Log(string message)
        {
            // Before InitData sets the repository, AppRepository is empty and the path begins with
            // \Logs\, which Windows resolves against the root of the current drive.
            String path = AppRepository + "\\Logs\\" + g_LogFileName + "";

            //append log on file

            if (File.Exists(path))
            {
                // File.AppendText creates a missing file as well, so both branches end in the same
                // state: the file holds all earlier lines plus this one.
                using (TextWriter tw = File.AppendText(path))
                {
                    DateTime dt = System.DateTime.Now;

                    // The prefix has the form [dd/MM/yyyy, hh:mm:ss] > message; hh is the 12-hour
                    // clock with no AM/PM marker, and .NET replaces each '/' with the current
                    // culture's date separator.
                    tw.WriteLine("[" + String.Format("{0:dd/MM/yyyy}, {0:hh:mm:ss}", dt) + "] > " + message);
                    tw.Close();
                }
            }
            else
            {
                using (TextWriter tw = File.CreateText(path))
                {
                    DateTime dt = System.DateTime.Now;

                    tw.WriteLine("[" + String.Format("{0:dd/MM/yyyy}, {0:hh:mm:ss}", dt) + "] > " + message);
                    tw.Close();
                }
            }
        }//Log

        /// <summary>
        /// Stays log.txt only until InitData replaces it with a per-session name built from the
        /// start time, so each run writes to its own file.
        /// </summary>
        private static string g_LogFileName = "log.txt";

        /// <summary>
        /// Null while the application's main window is not set or is not a MainWindow; most members
        /// below use it without a null check and would throw during early startup.
        /// </summary>
        public static MainWindow AppMainWindow
        {
            get { return Application.Current.MainWindow as MainWindow; }
        }

        //WPF app can't handle absolute [tab][F5] start up projects, therfore we need this
        //String with the name of the file the user has clicked on in order to start the appliction and want to open
        public static string AppStartupProjectClickedName
        {
            get;
            set;
        }

        public const string SER_VEGA_PAR_NAME = "SERIALE";

        /// <summary>
        /// One shared instance for the whole run; SwitchDisplayResolution reloads its styles for
        /// the new device and RotateDisplayRes resets its rect limits after every size change.
        /// </summary>
        private static DefaultValuesClass m_DefaultValues = new DefaultValuesClass();

        public static DefaultValuesClass DefaultValues
        {
            get { return m_DefaultValues; }
        }

        /// <summary>
        /// Empty until InitData or ReloadStrings loads a language; its Strings dictionary is also
        /// handed by reference to the display-rect library.
        /// </summary>
        private static StringManager m_Strings = new StringManager();

        /// <summary>
        /// Starts at the unrotated 7" size and is changed only by RotateDisplayRes.
        /// System.Drawing.Size is a struct, so Width and Height are written through this field;
        /// writing them through the TargetDisplayResolution property would only change a copy.
        /// </summary>
        private static System.Drawing.Size m_TargetDisplayResolution = new System.Drawing.Size(800, 480);

        /// <summary>
        /// Empty until InitData sets it to the repository folder under the local application data
        /// folder, written with forward slashes and ending in '/'.
        /// </summary>
        private static string m_ImagesImportDirectory = "";

        /// <summary>
        /// Reads straight from the main window's options panel with no null check, unlike
        /// CurrentDisplayRotation, so it must not be used before the main window is built.
        /// </summary>
        public static DisplayRects.TargetLanguages TargetLanguage1
        {
            get { return Global.AppMainWindow.groupMainScreen.MainOptions.TargetLanguage; }
        }//TargetLanguage1

        public static DisplayRects.TargetLanguages TargetLanguage2
        {
            get { return Global.AppMainWindow.groupMainScreen.MainOptions.TargetLanguage2; }
        }//TargetLanguage2

        /// <summary>
        /// Falls back to _0deg while the main window or its mode object is not built yet, so this
        /// is safe to call during startup.
        /// </summary>
        public static StandardRotations CurrentDisplayRotation
        {
            // The checks run left to right and stop at the first null, so the chain is only
            // dereferenced once every link exists.
            get { if (Global.AppMainWindow != null && Global.AppMainWindow.groupMainScreen != null && Global.AppMainWindow.groupMainScreen.Mode != null)
                        return Global.AppMainWindow.groupMainScreen.Mode.LCDRotation;

                        return StandardRotations._0deg;
            }
        }//CurrentDisplayRotation

        public static bool IsDisplayVertical
        {
            get {
                           // Only 90° and 270° count as vertical; 0°, 180° and the startup
                           // fallback of 0° all give false.
                           if (Global.CurrentDisplayRotation == StandardRotations._90deg || Global.CurrentDisplayRotation ==StandardRotations._270deg)
                               return true;
                           return false;
                }
        }//IsDisplayVertical

        public static bool IsVoicerLangEnabled(string lang)
        {
            // The codes are the same eight as in Languages and are matched case-sensitively, so
            // "en" or any other value falls to the default and reads as disabled.
            switch (lang)
            {
                case "EN": return Global.AppMainWindow.btnToggleVoicerEn.IsChecked;
                case "IT": return Global.AppMainWindow.btnToggleVoicerIt.IsChecked;
                case "FR": return Global.AppMainWindow.btnToggleVoicerFr.IsChecked;
                case "DE": return Global.AppMainWindow.btnToggleVoicerDe.IsChecked;
                case "RU": return Global.AppMainWindow.btnToggleVoicerRu.IsChecked;
                case "ES": return Global.AppMainWindow.btnToggleVoicerEs.IsChecked;
                case "PT": return Global.AppMainWindow.btnToggleVoicerPt.IsChecked;
                case "CZ": return Global.AppMainWindow.btnToggleVoicerCz.IsChecked;

                default:return false;
            }//switch
        }//IsVoicerLangEnabled

        #region Alternative project file management: days, weekdays and language

        public static int LoadedProjectVersion { get; set; }

        public static int StringVersion2NumericVersion(string version)
        {
            String[] parts = version.Split('.');
            String vNumeric = "";

            foreach (String part in parts)
            { 
                vNumeric+=part;
            }

            return int.Parse(vNumeric);
        }//StringVersion2NumericVersion

        #endregion
        #region Default project management

        //changed the path of TFT default projects from Images/TFT7 to Projects/TFT7
        public static string DefaultProjectPath(string forWichTargetDevice, int forWichOrientation)
        {
            //The path of default projects are relative to the Editor path+...
            string defPrjRelativePath = Global.AppPath.TrimEnd('\\');

            //folder name is defined by the target device
            defPrjRelativePath = String.Format("{0}\\Projects\\", defPrjRelativePath);
            // The case labels are the string constants of DisplayRects.TargetDevices; any other
            // key, including an empty one, uses the TFT7.0 folder.
            switch (forWichTargetDevice)
            {
                case DisplayRects.TargetDevices.TFT28P:
                    {
                        defPrjRelativePath = String.Format("{0}TFT2.8\\", defPrjRelativePath);
                        break;
                    }
                case DisplayRects.TargetDevices.TFT43P:
                    {
                        defPrjRelativePath = String.Format("{0}TFT4.3\\", defPrjRelativePath);
                        break;
                    }
                case DisplayRects.TargetDevices.TFT70P:
                    {
                        defPrjRelativePath = String.Format("{0}TFT7.0\\", defPrjRelativePath);
                        break;
                    }
                default:
                    {
                        //Set TFT7.0 as default, when not found an existing configuration
                        defPrjRelativePath = String.Format("{0}TFT7.0\\", defPrjRelativePath);
                        break;
                    }
            }

            // Only DisplayMode.VERTICAL selects "v"; every other value, including unknown numbers,
            // selects "h".
            String orient = "h";
            if (forWichOrientation == DisplayMode.VERTICAL)
                orient = "v";

            // The file name joins the orientation letter and the lower-cased UI language, e.g.
            // vertical with language "IT" gives default_v_it.ssd inside the device folder under
            // AppPath\Projects.
            defPrjRelativePath = String.Format("{0}\\default_{1}_{2}.ssd", defPrjRelativePath, orient, Properties.Settings.Default.Language.ToLower());
            return defPrjRelativePath;
        }//DefaultProjectPath

        /// <summary>
        /// Maps 90° and 270° to the vertical default project and 0°, 180° or any other value to the
        /// horizontal one.
        /// </summary>
        public static string DefaultProjectPath(string forWichTargetDevice, StandardRotations wichRotation)
        {
            if (wichRotation == StandardRotations._90deg || wichRotation == StandardRotations._270deg)
                return DefaultProjectPath(forWichTargetDevice, DisplayMode.VERTICAL);
            else
                return DefaultProjectPath(forWichTargetDevice, DisplayMode.HORIZONTAL);
        }//DefaultProjectPath
        #endregion

        #region Analogue Clock styles
        /// <summary>
        /// Not localized, english names are used for them
        /// </summary>
        public static string[] DefaultAnalogClockStyleNames
        {
            get
            {
                // A new array is built on each access, so a caller may change its copy without
                // affecting other callers.
                return new string[] { "black", "roman", "red" };
            }
        }//DefaultAnalogClockStyleNames
        #endregion
        #region Audio packages

        public static string[] Languages
        {
            // Parallel to VoxFolders: the entry at index i of one belongs to the entry at index i
            // of the other, and both hold eight items.
            get { return new string[] { "EN", "IT", "FR", "DE", "RU", "ES", "PT", "CZ" }; }
        }//Languages

        public static string[] VoxFolders
        {
            // Returns a fresh eight-item array on each access, ordered like Languages.
            get { return new string[] { "voxen", "voxit", "voxfr", "voxde", "voxur", "voxes", "voxpt", "voxcz" }; }
        }//VoxFolders
        #endregion
        #region Strings

        //Returns all translated strings
        public static StringManager StringsManagerObject
        {
            // Gives access to the whole manager, e.g. for the language selector or the library
            // initialization, while Strings(key) covers single lookups.
            get { return m_Strings; }
        }

        //Alias fore the most frequently used call
        public static string Strings(string key)
        {
            // Lookup goes through the manager's indexer, so it returns the text of the language
            // most recently loaded by InitData or ReloadStrings.
            return m_Strings[key];
        }//Strings
        #endregion

        /// <summary>
        /// Lets the user pick a new UI language with the current one proposed; the window is given
        /// the already loaded strings and the main window as owner.
        /// </summary>
        public static void ShowSelectLanguage()
        {
            WndLanguageSelector wndLang = new WndLanguageSelector();
            wndLang.Icon = Global.AppMainWindow.Icon;

            //For the moment all texts have same lenght
            wndLang.Width = 538;
            wndLang.Height = 152;

            wndLang.Init(Global.StringsManagerObject, new LocLanguages[] { LocLanguages.En, LocLanguages.It, LocLanguages.Fr, LocLanguages.De, LocLanguages.Ru, LocLanguages.Es, LocLanguages.Cz, LocLanguages.Pt });
            // Only the setting changes here; the visible texts stay in the old language until
            // ReloadStrings loads the new one.
            Properties.Settings.Default.Language = wndLang.ChooseLanguage(Properties.Settings.Default.Language, Global.AppMainWindow);
        }//ShowSelectLanguage

        public static void ReloadStrings()
        {
           // Strings come from the executable's base directory, not from AppPath, so the debugger
           // path stripping done in AppPath does not apply here.
           m_Strings.LoadStrings(Properties.Settings.Default.Language, System.AppDomain.CurrentDomain.BaseDirectory);
        }

        #region Display size and default values

        public static string NO_IMAGE_CAPTION
        {
            // Caption for an empty image slot: the localized "UserDefault" text in upper case,
            // taken from the currently loaded strings.
            get { return Strings("UserDefault").ToUpper(); }
        }//NO_IMAGE_CAPTION

        /// <summary>
        /// Max number of selectable user backgroud images.
        /// 20 for 7", 13 for the other devices.
        /// </summary>
        public static Int16 MAX_USER_BK_IMAGES
        {
            get
            {
                // Compares the setting with the TFT70P constant; any other device, including an
                // unknown key, gets the smaller limit.
                if (Properties.Settings.Default.Resolution == DisplayRects.TargetDevices.TFT70P)
                    return 20;
                else
                    return 13;
            }
        }//MAX_USER_BK_IMAGES

        //Returns default display resolution
        private static int DISPLAY_SIZE_W
        {
            get
            {
                // These are the unrotated panel sizes; RotateDisplayRes swaps them for 90° and
                // 270°, and any unknown device key falls back to the 7" size.
                string device = Properties.Settings.Default.Resolution;
                switch (device)
                {
                    // The three panels are 240x320, 480x272 and 800x480. Note that the 2.8" panel
                    // is taller than it is wide at _0deg.
                    case "TFT28P": return 240;
                    case "TFT43P": return 480;
                    case "TFT70P": return 800;
                    default: return 800;
                }//switch
            }//get
        }//DISPLAY_SIZE_W

        //Returns default display resolution
        private static int DISPLAY_SIZE_H
        {
            get
            {
                // Height counterpart of DISPLAY_SIZE_W with the same fallback, so an unknown key
                // gives the 800 by 480 panel.
                string device = Properties.Settings.Default.Resolution;
                switch (device)
                {
                    case "TFT28P": return 320;
                    case "TFT43P": return 272;
                    case "TFT70P": return 480;
                    default: return 480;
                }//switch
            }//get
        }//DISPLAY_SIZE_H

        //Return current display resolution
        public static System.Drawing.Size TargetDisplayResolution { get { return m_TargetDisplayResolution; } }

        //Return target display width based on setup
        public static int DISPLAY_WIDTH { get { return Global.TargetDisplayResolution.Width; } }

        //Return target display height based on setup
        public static int DISPLAY_HEIGHT { get { return Global.TargetDisplayResolution.Height; } }

        //Returns scale factor relative to a 800x480 display
        public static double SCALE_X { get { return ((double)Global.TargetDisplayResolution.Width / 800.0); } }
        /// <summary>
        /// Both factors use the current rotated resolution against the 800 by 480 panel, e.g. the
        /// 4.3" panel at 0° gives 480/800 = 0.6 and 272/480 ≈ 0.567, while at 90° the width factor
        /// becomes 272/800 = 0.34.
        /// </summary>
        public static double SCALE_Y { get { return ((double)Global.TargetDisplayResolution.Height / 480.0); } }

        //Returns target lcd pixel density
        public static double TargetDisplayPixelPitchX
        {
            get
            {
                // Per-device constants handed to the display-rect library; an unknown key falls
                // back to the 4.3" values here, while the size properties fall back to the 7"
                // panel.
                string device = Properties.Settings.Default.Resolution;
                switch (device)
                {
                    case "TFT28P": return 0.17583;
                    case "TFT43P": return 0.19792;
                    case "TFT70P": return 0.1926;
                    default: return 0.19792;
                }//switch
            }//get
        }

        public static double TargetDisplayPixelPitchY
        {
            get
            {
                // Same device lookup as the X pitch, with the same 4.3" fallback for an unknown
                // key.
                string device = Properties.Settings.Default.Resolution;
                switch (device)
                {
                    case "TFT28P": return 0.2425;
                    case "TFT43P": return 0.19485;
                    case "TFT70P": return 0.179;
                    default: return 0.19485;
                }//switch
            }//get
        }

        //Return the path of image folders associated to the current device
        private static string DEFAULT_IMG_PATH
        {
            get
            {
                // Returns only the folder name; the Startup* properties put AppPath in front of
                // it, and CustomAnalogueClockPath puts AppRepository in front of it.
                string device = Properties.Settings.Default.Resolution;
                switch (device)
                {
                    case "TFT28P": return "DefaultImage28";
                    case "TFT43P": return "DefaultImage43";
                    case "TFT70P": return "DefaultImage70";
                    default: return "DefaultImage70";
                }//switch
            }//get
        }//DEFAULT_IMG_PATH

        private static string DEFAULT_BKGND_IMG_PATH
        {
            // Relative path under the device image folder, e.g. DefaultImage70\Backgrounds on the
            // 7" panel; the sibling properties below follow the same pattern.
            get { return String.Format("{0}\\Backgrounds", Global.DEFAULT_IMG_PATH); }
        }//DEFAULT_BKGND_IMG_PATH

        //Associated with Arrow images
        private static string DEFAULT_LFDIR_IMG_PATH
        {
            get { return String.Format("{0}\\Arrow", Global.DEFAULT_IMG_PATH); }
        }//DEFAULT_LFDIR_IMG_PATH

        //Associated with Alarms images
        private static string DEFAULT_LFSTA_IMG_PATH
        {
            get { return String.Format("{0}\\Alarms", Global.DEFAULT_IMG_PATH); }
        }//DEFAULT_LFSTA_IMG_PATH

        //Associated with Logos images
        private static string DEFAULT_LOGOS_IMAG_PATH
        {
            get { return String.Format("{0}\\Logos", Global.DEFAULT_IMG_PATH); }
        }//DEFAULT_LOGOS_IMAG_PATH

        //Associated with Analogue clocks images
        private static string DEFAULT_ANALOGUE_CLOCK_STYLES_PATH
        {
            get { return String.Format("{0}\\AnalogueClock", Global.DEFAULT_IMG_PATH); }
        }//DEFAULT_ANALOGUE_CLOCK_STYLES_PATH

        //Return the correct splash screen image filename
        public static string DEFAULT_SPLASH_SCREEN_IMAGE
        {
            get
            {
                // Only the 4.3" panel uses a bitmap splash image; every other device key gets the
                // png.
                if (Properties.Settings.Default.Resolution == DisplayRects.TargetDevices.TFT43P)
                    return "_SplashScreen.bmp";
                else
                    return "_SplashScreen.png";
            }//get
        }//DEFAULT_SPLASH_SCREEN_IMAGE

        //Return the correct splash screen image filename for 90° orientation
        public static string DEFAULT_SPLASH_SCREEN_IMAGE_90
        {
            get
            {
                // For devices other than the 4.3" panel this returns the same file as
                // DEFAULT_SPLASH_SCREEN_IMAGE, so one image serves both orientations.
                if (Properties.Settings.Default.Resolution == DisplayRects.TargetDevices.TFT43P)
                    return "_SplashScreen90.bmp";
                else
                    return "_SplashScreen.png";
            }//get
        }//DEFAULT_SPLASH_SCREEN_IMAGE_90

        //Return the correct background image
        public static string DEFAULT_BACKGROUND_IMAGE
        {
            get
            {
                // On the 4.3" panel the file depends on the live rotation: 0° or 180° pick the
                // horizontal bitmap, any other rotation the 90 variant; other devices get an empty
                // name.
                if (Properties.Settings.Default.Resolution == DisplayRects.TargetDevices.TFT43P)
                {
                    return (CurrentDisplayRotation == StandardRotations._0deg ||
                           CurrentDisplayRotation ==StandardRotations._180deg) ? "sfondodefaultblu.bmp" : "sfondodefaultblu90.bmp";
                }
                else
                    return ""; //Bacground is not used in TFT7, 13th July 2018
            }
        }//DEFAULT_BACKGROUND_IMAGE

        //Return the correct default user background image
        public static string DEFAULT_DEFAULT_USER_BK_IMAGE
        {
            get
            {
                // The 4.3" name matches its horizontal DEFAULT_BACKGROUND_IMAGE, so both default
                // to the same bitmap there.
                if (Properties.Settings.Default.Resolution == DisplayRects.TargetDevices.TFT43P)
                    return "sfondodefaultblu.bmp";
                else
                    return "default.png";
            }
        }//DEFAULT_DEFAULT_USER_BK_IMAGE

        //Return the correct default user background image for 90° orientation
        public static string DEFAULT_DEFAULT_USER_BK_IMAGE_90
        {
            get
            {
                if (Properties.Settings.Default.Resolution == DisplayRects.TargetDevices.TFT43P)
                    return "sfondodefaultblu90.bmp";
                else
                    return "default_v.png";
            }
        }//DEFAULT_DEFAULT_USER_BK_IMAGE_90

        //Return the correct set of images associated to lift direction
        public static string[] DEFAULT_LIFT_DIR_FRAMES
        {
            get
            {
                // Array length depends on the device: 3 frames for the 2.8" panel, 13 for the 4.3"
                // panel and 9 for the 7" panel or any unknown key.
                string device = Properties.Settings.Default.Resolution;
                switch (device)
                {
                    case "TFT28P": return new string[] { "up-black.bmp", "dw-black.bmp", "up-dw-black.bmp" };
                    case "TFT43P": return new string[] { "frecciabianca0salita.png", "frecciabianca0salita.png", "frecciabianca1salita.png", "frecciabianca2salita.png", "up_arrow5.png",
                                                         "frecciabianca0discesa.png", "frecciabianca0discesa.png", "frecciabianca1discesa.png", "frecciabianca2discesa.png", "down_arrow5.png",
                                                         "doppiafrecciabianca.png", "frecciabianca0salita1.png", "frecciabianca0discesa.png" };
                    case "TFT70P":
                    default: return new string[] { "trianglem1up.png", "trianglem2up.png", "trianglem3up.png", "trianglem1.png", "trianglem2.png", "trianglem3.png",
                                                   "updown_arrow.png", "up_arrow.png", "down_arrow.png" };
                }//switch
            }//get
        }//DEFAULT_LIFT_DIR_FRAMES

        //TFT7 has 21 states, the other devices only 1 (ALLARMI)
        public static int LiftStatesCount
        {
            get
            {
                // For the 7" panel this matches the 21 entries of DEFAULT_LIFT_STATE_FIRST_FRAMES
                // and DEFAULT_LIFT_STATE_FRIENDLY_KEYS; other devices report 1 although their
                // arrays hold 8 or 11 entries.
                if (Properties.Settings.Default.Resolution == DisplayRects.TargetDevices.TFT70P)
                    return 21; //ALLARMI have been splitted in area and piano received, 27th July 2018
                else
                    return 1;
            }//get
        }//LiftStatesCount

        public static int ServiceMessagesCount
        {
            get
            {
                // Read when ClsServiceMessages is built in InitData and SwitchDisplayResolution,
                // so the list is sized for the device selected at that moment.
                if (Properties.Settings.Default.Resolution == DisplayRects.TargetDevices.TFT70P)
                    return 32;
                else
                    return 22;
            }
        }//ServiceMessagesCount


        //Return the correct set of images associated to lift state at first frame
        public static string[] DEFAULT_LIFT_STATE_FIRST_FRAMES
        {
            get
            {
                // For each device this array has the same length as
                // DEFAULT_LIFT_STATE_FRIENDLY_KEYS (8, 11 and 21), so index i here lines up with
                // index i there; the TFT70P label falls through to the default case.
                string device = Properties.Settings.Default.Resolution;
                switch (device)
                {
                    case "TFT28P": return new string[] { "AllarmeInAtto.png", "Allarmericevuto.png", "CaricoCompleto.png", "FuoriServizio.png",
                                                         "Incendio.png", "Manutenzione.png", "Riservato.png", "Sovraccarico.png" };
                    case "TFT43P": return new string[] { "allarme-in-atto.png", "allarme-ricevuto3.png", "emergenza.png", "error.png", "pompieri.png", "max-persone.png",
                                                         "init.png", "manutenzione.png", "fuori-servizio.png", "ovl-1.png", "riservato.png" };
                    case "TFT70P":
                    default: return new string[] { "max-persone.png", "ovl-11.png", "allarme-in-atto1.png", "allarme-ricevuto3.png", "init.png", "manutenzione1.png",
                                                   "incendio1.png", "emergenza.png", "riservato.png", "inductive.png", "fuori-servizio1.png", "error.png",
                                                   "hospital.png", "evac.png", "pompieri1.png", "special.png", "open.png", "close.png",
                                                   "uscire-fuori.png", "wait.png", "speak.png" };
                }//switch
            }//get
        }//DEFAULT_LIFT_STATE_FIRST_FRAMES

        //Return the set of text keys associated to lift states
        public static string[] DEFAULT_LIFT_STATE_FRIENDLY_KEYS
        {
            get
            {
                // String-table keys, not visible texts; each key is turned into text through
                // Strings, so the names follow the UI language.
                string device = Properties.Settings.Default.Resolution;
                switch (device)
                {
                    case "TFT28P": return new string[] { "AlarmActiveText", "AlarmReceivedText", "FullLoadText", "OutOfServiceText",
                                                         "FireFightersText", "MaintenanceText", "ReservedText", "OverloadText" };
                    case "TFT43P": return new string[] { "AlarmActiveText43", "AlarmReceivedText43", "EmergencyText43", "ErrorText43", "FireFightersText43", "FullLoadText43",
                                                         "InitText43", "MaintenanceText43", "OutOfServiceText43", "OverloadText43", "ReservedText43" };
                    case "TFT70P":
                    default: return new string[] { "FullLoadText", "OverloadText", "AlarmActiveText", "AlarmReceivedText", "InitText", "MaintenanceText",
                                                   "FireFightersText", "EmergencyText", "ReservedText", "InductiveText", "OutOfServiceText", "ErrorText",
                                                   "HospitalText", "EvacText", "FireEvacText", "SpecialText", "OpenText", "CloseText",
                                                   "LeaveText", "WaitText", "SpeakText" };
                }//switch
            }//get
        }//DEFAULT_LIFT_STATE_FRIENDLY_KEYS

        //Return the default set of month names
        public static string[] DEFAULT_MONTHS_KEYS
        {
            get
            {
                // Twelve keys with January at index 0, so a 1-based month number needs subtracting
                // 1 before indexing.
                return new string[] { "JanuaryText", "FebruaryText", "MarchText",
                                                     "AprilText",   "MayText",    "JuneText",
                                                     "JulyText",    "AugustText", "SeptemberText",
                                                     "OctoberText", "NovemberText", "DecemberText" };
            }//get
        }//DEFAULT_MONTHS_KEYS

        //Return the default set of weekday names
        public static string[] DEFAULT_WEEKDAYS_KEYS
        {
            get
            {
                // Seven keys starting with Sunday at index 0, the same order as the numeric values
                // of .NET DayOfWeek.
                return new string[] { "SundayText", "MondayText", "TuesdayText", "WednesdayText", "ThursdayText", "FridayText", "SaturdayText" };
            }
        }//DEFAULT_WEEKDAYS_KEYS

        //Max width allowed for textes and image containers
        public static int MAX_RECT_WIDTH
        {
            // Follows the rotated resolution, so on the 4.3" panel at 90° a rect may be at most
            // 272 pixels wide.
            get { return Global.TargetDisplayResolution.Width; }
        }//MAX_RECT_WIDTH

        //Max height for textes and image containers
        public static int MAX_RECT_HEIGHT
        {
            get { return Global.TargetDisplayResolution.Height; }
        }//MAX_RECT_HEIGHT

        /// <summary>
        /// Pixel constants shared by the editor; the minimum rect size is also passed to the
        /// display-rect library and used to derive MAX_RECT_LEFT and MAX_RECT_TOP.
        /// </summary>
        public const int RulerSize = 20;
        public const int IDX_USER_BK_COLOR_IMAGE = 20;
        public const string DEFAULT_EMERGENCY_BK_IMAGE = "white.png";
        public const string DEFAULT_EMERGENCY_BK_IMAGE_90 = "white90.png";

        public const int MAX_CUSTOM_ANIMATIONS = 10;
        public const int MAX_CUSTOM_IMAGES = 10;
        public const int MAX_CUSTOM_TEXTS  = 10;


        /// <summary>
        /// A rect may not shrink below 12 by 12 pixels, and its top-left corner may not go below
        /// 0,0.
        /// </summary>
        public const int MIN_RECT_WIDTH = 12;
        public const int MIN_RECT_HEIGHT = 12;
        public const int MIN_RECT_LEFT = 0;
        public const int MIN_RECT_TOP = 0;

        //Max left allowed for textes and image containers

        public static int MAX_RECT_LEFT
        {
            // Keeps room for a minimum-width rect at the right edge, e.g. 800 - 12 = 788 on the
            // unrotated 7" panel.
            get { return Global.DISPLAY_WIDTH - MIN_RECT_WIDTH; }
        }//MAX_RECT_LEFT

        //Max top for textes and image containers
        public static int MAX_RECT_TOP
        {
            // Keeps room for a minimum-height rect at the bottom, e.g. 480 - 12 = 468 on the
            // unrotated 7" panel, or 800 - 12 = 788 once it is rotated to 90°.
            get { return Global.DISPLAY_HEIGHT - MIN_RECT_HEIGHT; }
        }//MAX_RECT_TOP
        #endregion

        #region Default installation paths

        //Identify the folder contenent default images for current device set
        public static string StartupImgPath
        {
            // AppPath already ends with a separator, so this gives e.g. <AppPath>DefaultImage70\
            // with a trailing backslash, ready to have file names appended; the following Startup
            // paths work the same way.
            get { return String.Format("{0}{1}\\", AppPath, DEFAULT_IMG_PATH); }
        }//StartupImgPath

        public static string StartupBkImgPath
        {
            get { return String.Format("{0}{1}\\", AppPath, DEFAULT_BKGND_IMG_PATH); }
        }//StartupBkImgPath

        public static string StartupDirImgPath
        {
            get { return String.Format("{0}{1}\\", AppPath, DEFAULT_LFDIR_IMG_PATH); }
        }//StartupDirImgPath

        public static string StartupStateImgPath
        {
            get { return String.Format("{0}{1}\\", AppPath, DEFAULT_LFSTA_IMG_PATH); }
        }//StartupStateImgPath

        public static string StartupLogosImgPath
        {
            get { return String.Format("{0}{1}\\", AppPath, DEFAULT_LOGOS_IMAG_PATH); }
        }//StartupLogosImgPath

        public static string DefaultAnalogueClockPath
        {
            get { return String.Format("{0}{1}\\", Global.AppPath, DEFAULT_ANALOGUE_CLOCK_STYLES_PATH); }
        }//DefaultAnalogueClockPath

        public static string CustomAnalogueClockPath
        {
            // Lives under the writable repository rather than under AppPath, so imported clock
            // styles stay apart from the installed defaults; the result mixes the repository's
            // forward slashes with backslashes.
            get { return String.Format("{0}{1}\\", Global.AppRepository, DEFAULT_ANALOGUE_CLOCK_STYLES_PATH); }
        }//CustomAnalogueClockPath

        //Identify the directory (the one visible as classic directory from any program) as repository of images
        public static string AppRepository
        {
            // Empty string until InitData; afterwards the repository path with a trailing '/'.
            get { return m_ImagesImportDirectory; }
        }//AppRepository

        //Returns the folder where current TFT displayeditor was launched,
        //so if users launced it from a folder x, default images will be searched in folder x
        public static string AppPath
        {
            get
            {
                // BaseDirectory ends with a directory separator, which the path properties built
                // on AppPath rely on.
                string currentPath = System.AppDomain.CurrentDomain.BaseDirectory;

                //When debugging, strip the build configuration folder
                String fullPathName = currentPath;
                // Only under a debugger, every "Release\" or "Debug\" in the path is removed, e.g.
                // ...\Editor\bin\Debug\ becomes ...\Editor\bin\, so the default folders are looked
                // up beside the build output folders.
                if (Debugger.IsAttached)
                {
                    fullPathName = fullPathName.Replace(@"Release\", "");
                    fullPathName = fullPathName.Replace(@"Debug\", "");
                }

                return fullPathName;
            }
        }//AppPath

        public static string ExportPath { get; set; }
        #endregion

        #region General behaviours

        public static string AppTitle
        {
            get
            {
                // The title prefix changes with the device, so ExtractProjectNameFromTitle must be
                // called with the same device selected as when the window title was built.
                string device = Properties.Settings.Default.Resolution;
                switch (device)
                {
                    case "TFT28P": return String.Format("TFT 2.8\" Display Editor v{0}", Global.APP_VERSION);
                    case "TFT43P": return String.Format("TFT 4.3\" Display Editor v{0}", Global.APP_VERSION);
                    case "TFT70P": return String.Format("TFT 7\" Display Editor v{0}", Global.APP_VERSION);
                    default: return String.Format("TFT 7\" Display Editor v{0}", Global.APP_VERSION);
                }//switch

            }
        }//AppTitle

        /// <summary>
        /// Gets or sets zoom factor in % type; 1 correspond to 100%, 2 to 200% and so on
        /// </summary>
        public static float ViewZoom { get; set; }

        /// <summary>
        /// To supply floor description as index / string when having a list of floor descriptions with dependencies between description, index and image
        /// </summary>
        public static ClsFloorTable FloorTable
        { 
            // Null until InitData creates the table; SwitchDisplayResolution later replaces it
            // with a new instance, so callers should read the property again rather than keep a
            // reference.
            get
            {
                return m_FloorTable;
            }
        }//FloorTable


        //To supply service messages as index / string when having a list of messages
        public static ClsServiceMessages ServiceMessages
        {
            // Null until InitData; replaced on every device switch with a list sized by
            // ServiceMessagesCount.
            get
            {
                return m_ServiceMessages;
            }
        }//ServiceMessages

        /// <summary>
        /// All three helpers use the device-specific AppTitle as the caption; this one only offers
        /// OK.
        /// </summary>
        public static MessageBoxResult ShowOkOnlyMessageBox(String message, MessageBoxImage image)
        {
            return MessageBox.Show(message, AppTitle, MessageBoxButton.OK, image);
        }


        /// <summary>
        /// Returns MessageBoxResult.Yes or MessageBoxResult.No from a standard two-button box.
        /// </summary>
        public static MessageBoxResult ShowYesNoMessageBox(String message, MessageBoxImage image)
        {
            return MessageBox.Show(message, AppTitle, MessageBoxButton.YesNo, image);
        }

        public static MessageBoxResult ShowCustomYesNoCancelMessageBox(String message, String otherFuncCaption, MessageBoxImage image)
        {
            // The first two buttons use the localized OK and NO texts and the third uses the
            // caller's caption; the main window owns the dialog.
            return CustomMessageBox.Show(message, Global.AppTitle, image, Global.Strings("OK"), Global.Strings("NO"), otherFuncCaption, AppMainWindow);
        }
        #endregion

        //Convert drpIndex into an item in DisplayRects.WorkingModes, because 28 and 43 have different object
        //declarations
        public static DisplayRects.WorkingModes ComboIndexToWorkingMode(int value)
        {
            // Each device class keeps its own combo order, so the same index can stand for
            // different working modes; unknown keys use the 7" mapping, like the three methods
            // below.
            string device = Properties.Settings.Default.Resolution;
            switch (device)
            {
                case "TFT28P": return Devices.TFT28.ValueToWorkingMode(value);
                case "TFT43P": return Devices.TFT43.ValueToWorkingMode(value);
                case "TFT70P": return Devices.TFT70.ValueToWorkingMode(value);
                default: return Devices.TFT70.ValueToWorkingMode(value);
            }//switch
        }//ComboIndexToWorkingMode

        public static int WorkingModeToComboIndex(DisplayRects.WorkingModes workMode)
        {
            string device = Properties.Settings.Default.Resolution;
            switch (device)
            {
                case "TFT28P": return Devices.TFT28.WorkingModeToValue(workMode);
                case "TFT43P": return Devices.TFT43.WorkingModeToValue(workMode);
                case "TFT70P": return Devices.TFT70.WorkingModeToValue(workMode);
                default: return Devices.TFT70.WorkingModeToValue(workMode);
            }//switch
        }//WorkingModeToComboIndex

        public static DisplayRects.TargetLanguages MenuLangComboIndexToLanguage(int comboIndex)
        {
            string device = Properties.Settings.Default.Resolution;
            switch (device)
            {
                case "TFT28P": return Devices.TFT28.MenuLangComboIndexToLanguage(comboIndex);
                case "TFT43P": return Devices.TFT43.MenuLangComboIndexToLanguage(comboIndex);
                case "TFT70P": return Devices.TFT70.MenuLangComboIndexToLanguage(comboIndex);
                default: return Devices.TFT70.MenuLangComboIndexToLanguage(comboIndex);
            }//switch
        }//MenuLangComboIndexToLanguage

        public static int LanguageToMenuLangComboIndex(DisplayRects.TargetLanguages language)
        {
            string device = Properties.Settings.Default.Resolution;
            switch (device)
            {
                case "TFT28P": return Devices.TFT28.LanguageToMenuLangComboIndex(language);
                case "TFT43P": return Devices.TFT43.LanguageToMenuLangComboIndex(language);
                case "TFT70P": return Devices.TFT70.LanguageToMenuLangComboIndex(language);
                default: return Devices.TFT70.LanguageToMenuLangComboIndex(language);
            }//switch
        }//LanguageToMenuLangComboIndex

        public static DisplayRects.Image.AnimatedImageDisplayRect.AnimationTypes AnimationModeComboIndexToEnumValue(int comboIndex)
        {
            string device = Properties.Settings.Default.Resolution;
            switch (device)
            {
                case "TFT28P": return Devices.TFT28.AnimationModeComboIndexToEnumValue(comboIndex);
                case "TFT43P": return Devices.TFT43.AnimationModeComboIndexToEnumValue(comboIndex);
                case "TFT70P": return Devices.TFT70.AnimationModeComboIndexToEnumValue(comboIndex);
                default: return Devices.TFT70.AnimationModeComboIndexToEnumValue(comboIndex);
            }//switch
        }//AnimationModeComboIndexToEnumValue

        public static int AnimationModeEnumValueToComboIndex(DisplayRects.Image.AnimatedImageDisplayRect.AnimationTypes animationMode)
        {
            string device = Properties.Settings.Default.Resolution;
            switch (device)
            {
                case "TFT28P": return Devices.TFT28.AnimationModeEnumValueToComboIndex(animationMode);
                case "TFT43P": return Devices.TFT43.AnimationModeEnumValueToComboIndex(animationMode);
                case "TFT70P": return Devices.TFT70.AnimationModeEnumValueToComboIndex(animationMode);
                default: return Devices.TFT70.AnimationModeEnumValueToComboIndex(animationMode);
            }//switch
        }//AnimationModeEnumValueToComboIndex

        //Get the target project name from the MainWindow title
        public static string ExtractProjectNameFromTitle(string wndTitle)
        {
            try
            {
                // Cuts off the AppTitle prefix and then strips decorations from the end, e.g.
                // AppTitle + " - Demo.ssd (*)" leaves " - Demo.ssd (*)", then "Demo.ssd (*)",
                // "Demo.ssd" and finally "Demo". A title shorter than AppTitle makes Substring
                // throw, and the catch turns that into "".
                String txt = wndTitle.Substring(AppTitle.Length, wndTitle.Length - AppTitle.Length);

                //Remove separator
                Int32 idx = txt.LastIndexOf(" - ");
                if (idx >= 0) { txt = txt.Remove(idx, 3); }

                //Remove modified marker
                Int32 idx2 = txt.LastIndexOf(" (*)");
                if (idx2 >= 0) { txt = txt.Remove(idx2, 4); }

                //Remove extension
                Int32 idx3 = txt.LastIndexOf(".ssd");
                if (idx3 >= 0) { txt = txt.Remove(idx3, 4); }

                //Remove trailing spaces
                return txt.TrimEnd();
            }
            catch { }

            return "";
        }//ExtractProjectNameFromTitle

        //When occour to parse a string value into an boolean value it is possible to specify
        //a replace value which will be returned from this function
        public static bool ParseBool(String value, bool currentValue)
        {
            // Boolean.TryParse accepts only "True" or "False" in any letter case, with surrounding
            // whitespace allowed, so e.g. "1" or an empty string return currentValue.
            bool retVal = false;

            if (!Boolean.TryParse(value, out retVal))
                return currentValue;

            return retVal;
        }//ParseBool

        //When occour to parse a string value into an int value it is possible to specify
        //a replace value which will be returned from this function
        public static int ParseInt(String value, int currentValue)
        {
            // A null, empty or non-numeric string, or one outside the Int32 range, returns
            // currentValue unchanged.
            int outVal = 0;
            if (!Int32.TryParse(value, out outVal))
                return currentValue;

            return outVal;
        }//ParseInt

        //Verify that a value falls within two valid limits, when not, a replace
        //replace value is returned into specified out parameters, so that it can be
        //used to overwrite the incorrect value
        public static bool CheckValue(int newValue, int min, int max, ref string replaceValue)
        {
            // In range, replaceValue is set to the text "null" and true is returned; out of range
            // it gets the nearest bound, e.g. 5 with limits 12..800 returns false and "12", and
            // 900 returns false and "800".
            replaceValue = "null";
            if (newValue < min)
            {
                replaceValue = String.Format("{0}", min);
                return false;
            }
            else if (newValue > max)
            {
                replaceValue = String.Format("{0}", max);
                return false;
            }

            return true;
        }//CheckValue

        public static string EnumSystemParameters()
        {
            StringBuilder sb = new StringBuilder();

            // Lists the name of each public property of SystemParameters, one per line ending in
            // '\n', without its value.
            Type myType = typeof(SystemParameters);
            foreach (PropertyInfo pi in myType.GetProperties())
            {
                sb.AppendFormat("{0}\n", pi.Name);
            }//foreach 

            return sb.ToString();
        }//EnumSystemParameters

        #region Read project from Embedded Resources

        public static string ExtractString(string fullString, string beginTag, string endTag)
        {
            // With "<a>x</a>", "<a>" and "</a>", lPos is 3 and rPos is 4, giving "x"; when the end
            // tag does not come after that start position, the whole input is returned.
            int lPos = fullString.IndexOf(beginTag) + beginTag.Length;
            int rPos = fullString.IndexOf(endTag);
            if (rPos > lPos)
                return fullString.Substring(lPos, rPos - lPos);
            return fullString;
        }

        /// <summary>
        /// Returns null when the section header is never found, otherwise the key/value pairs of
        /// the lines that follow it up to the first empty line or the end of the text.
        /// Dictionary.Add throws on a key seen twice in one section.
        /// </summary>
        public static Dictionary<String, String> ReadProjectFileSection(StringBuilder fileContent, String section)
        {
            Dictionary<String, String> dicRetVal = new Dictionary<string, string>();
            using (StringReader reader = new StringReader(fileContent.ToString()))
            {
                String line = "";
                // The header must match a whole line exactly and case-sensitively; the header line
                // itself is not added to the result.
                while (line != section)
                {
                    line = reader.ReadLine();

                    if (line == null) //reached EOF
                        return null;
                }

                //now read till break
                line = reader.ReadLine();
                // An empty line ends the section, so the next section's header is never read as a
                // pair.
                while (!String.IsNullOrEmpty(line))
                {
                    if (!line.Contains("FontStyle"))
                    {
                        String[] keyValueArray = line.Split('=');
                        // A line counts only when it splits into exactly two parts; a value that
                        // itself contains '=' or a line with no '=' shows the invalid-project
                        // message and is skipped.
                        if (keyValueArray.Length == 2)
                            dicRetVal.Add(keyValueArray[0], keyValueArray[1]);
                        else
                            MessageBox.Show(Strings("INVALIDPRJ"), AppTitle, MessageBoxButton.OK);
                    }
                    else if (line.Contains("FontStyleExt"))
                    {
                        // FontStyleExt lines are checked before the generic FontStyle branch
                        // because they also contain "FontStyle"; everything after the tag is kept
                        // as the value.
                        const string tagA = "FontStyleExt=";
                        if (!line.Contains(tagA))
                            MessageBox.Show(Strings("INVALIDPRJ"), AppTitle, MessageBoxButton.OK);

                        line = line.Substring(tagA.Length);
                        dicRetVal.Add("FontStyleExt", line);
                    }
                    else //in this locale number with float use , as decimal separator
                    {
                        // Here the value carries a font description that may contain '=' and
                        // commas, so it is cut out by position instead of being split on '='.
                        const string tagA = "FontStyle=[Font: ";
                        if (!line.Contains(tagA))
                            MessageBox.Show(Strings("INVALIDPRJ"), AppTitle, MessageBoxButton.OK);

                        line = line.Substring(tagA.Length);
                        line = line.TrimEnd(']');

                        const string tagB = "FontStyle";
                        // pos is just after "Size=" and posB is the first comma after it, e.g. in
                        // "Name=Arial, Size=12,5, Units=3" posB is the comma between 12 and 5.
                        int pos = line.IndexOf("Size=") + "Size=".Length;
                        int posB = line.IndexOf(",", pos + 1);
                        //size specified without decimals
                        if (line.IndexOf(",", posB + 1) - posB < 4)
                        {
                            // That comma is treated as a decimal comma when the next comma is
                            // fewer than 4 characters away, so "Size=12,5, Units=3" becomes
                            // "Size=12.5, Units=3", while in "Size=12, Units=3" the next comma is
                            // 9 characters away and the line is kept as it is.
                            line = line.Substring(0, posB) + "." + line.Substring(posB + 1);
                        }
                        // Stored under the plain FontStyle key with the prefix and closing bracket
                        // already removed.
                        dicRetVal.Add(tagB, line);
                    }

                    line = reader.ReadLine();
                }//while
            }//using

            return dicRetVal;
        }//ReadProjectFileSection
        #endregion

        #region Folders and Paths

        //Mkaes a backup copy of file in archive folder
        public static string BackupAudioFile(String Source, string ProjectFilePath, String relativePath)
        {
            // Builds the copy's place from the project file, e.g. source C:\a\ding.wav, project
            // D:\prj\Demo.ssd and relativePath "/voxen/" give /Demo_sounds/voxen/ding.wav and
            // D:\prj\Demo_sounds\voxen\ding.wav. relativePath is inserted as given, so it needs
            // its own leading and trailing '/'.
            string prjNameNoExt = Path.GetFileNameWithoutExtension(ProjectFilePath);
            string fileName = Path.GetFileName(Source);
            string imageRelativePathMinusPrjFolder = String.Format("/{0}_sounds{1}{2}", prjNameNoExt, relativePath, fileName);

            string prjFileName = Path.GetFileName(ProjectFilePath);
            string projectFileFolder = ProjectFilePath.Substring(0, ProjectFilePath.Length - prjFileName.Length - 1);
            string imageAbsolutePath = String.Format("{0}{1}", projectFileFolder, imageRelativePathMinusPrjFolder.Replace('/', '\\'));
            string imageName = Path.GetFileName(imageAbsolutePath);
            string pureFolder = imageAbsolutePath.Substring(0, imageAbsolutePath.Length - imageName.Length - 1);

            //create Folders
            if (!Directory.Exists(pureFolder))
                Directory.CreateDirectory(pureFolder);

            // When no file of that name exists yet, the source is copied as is and the
            // forward-slash path relative to the project folder is returned.
            if (!File.Exists(imageAbsolutePath))
            {
                File.Copy(Source, imageAbsolutePath);
                return imageRelativePathMinusPrjFolder;
            }

            //Duplicated file, adjust name
            string tmpPath = imageAbsolutePath;
            int idx = 1;
            // On a name clash a counter is put before the extension until a free name is found,
            // e.g. ding_1.wav, then ding_2.wav; an existing file is never overwritten.
            while (File.Exists(tmpPath))
            {
                tmpPath = String.Format("{0}\\{1}_{2}{3}", Path.GetDirectoryName(imageAbsolutePath), Path.GetFileNameWithoutExtension(imageAbsolutePath), idx, Path.GetExtension(imageAbsolutePath));
                idx++;
            }

            File.Copy(Source, tmpPath);
            // The returned relative path uses the renamed file, so the project refers to the new
            // copy and not to the older file.
            return String.Format("/{0}_sounds{1}{2}", prjNameNoExt, relativePath, Path.GetFileName(tmpPath));
        }//BackupAudioFile

        //Copies an audio file of the project into the app repository
        public static string LoadAudioFile(String RelativeImgPath, string ProjectFilePath, string AppImagePath, String langPrefix, String alternativeName)
        {
            // Turns a project-relative audio path into a copy inside the repository folder given
            // by AppImagePath and returns the destination path, or "" when the source is missing
            // or either path leaves its folder.
            String prjNameNoExt = Path.GetFileNameWithoutExtension(ProjectFilePath);
            String prjFolder = String.Format("{0}_sounds", prjNameNoExt);
            // Names the sounds folder after the project name minus its last three characters, e.g.
            // Demo_en gives Demo_sounds; the project name needs at least three characters or
            // Substring throws.
            String prjFolderAlt = String.Format("{0}_sounds", prjNameNoExt.Substring(0, prjNameNoExt.Length - 3));

            string indexVoxeExists = "/vox/";
            // Tries /vox/ and then /vox1/ to /vox9/, stopping at the first one found in the path;
            // if none is found the variable ends as /vox9/.
            for (int i = 1; (!RelativeImgPath.Contains(indexVoxeExists) && (i < 10)); i++)
                indexVoxeExists = String.Format("/vox{0}/", i);

            String finalImgPart = "";
            // Strips the leading "/<folder>/" from the relative path, e.g.
            // /Demo_en_sounds/voxen/ding.wav with folder Demo_en_sounds gives voxen/ding.wav, and
            // /vox3/ding.wav gives ding.wav. When no folder matches, finalImgPart stays empty.
            if (RelativeImgPath.Contains(prjFolder))
                finalImgPart = RelativeImgPath.Substring(prjFolder.Length + 2, RelativeImgPath.Length - prjFolder.Length - 2);
            else if (RelativeImgPath.Contains(prjFolderAlt))
                finalImgPart = RelativeImgPath.Substring(prjFolderAlt.Length + 2, RelativeImgPath.Length - prjFolderAlt.Length - 2);
            else if (RelativeImgPath.Contains(indexVoxeExists))
            {
                prjFolder = indexVoxeExists.Trim('/');
                finalImgPart = RelativeImgPath.Substring(prjFolder.Length + 2, RelativeImgPath.Length - prjFolder.Length - 2);
            }

            String destPath = String.Format("{0}{1}", AppImagePath, finalImgPart);
            String projectFolder = ProjectFilePath.Substring(0, ProjectFilePath.Length - Path.GetFileName(ProjectFilePath).Length - 1);
            // Joins the project's folder with the relative path, its '/' turned into '\', e.g.
            // D:\prj\Demo_en_sounds\voxen\ding.wav.
            String sourcePath = projectFolder + RelativeImgPath.Replace("/", "\\");

            //This test exists because when a project is loaded as self contained, and the main window owns Project FileName property,
            //ihe image is also copied from app repository to project repository, but skipped by this function

            //When importing, or when the file is missing, the editor can recover files from the alternate name,
            //so we need to perform the replacement
            if ((AppMainWindow.IsImportingProject) || (!File.Exists(sourcePath)))
            {
                // Every occurrence of the file name in the path is replaced by alternativeName,
                // and the file under that name must exist or the method stops with a warning.
                sourcePath = sourcePath.Replace(Path.GetFileName(sourcePath), alternativeName);
                if (!File.Exists(sourcePath))
                {
                    MessageBox.Show(String.Format("Missing image file: {0}", sourcePath), AppTitle, MessageBoxButton.OK, MessageBoxImage.Warning);
                    return "";
                }
            }

            //Source must stay inside the project folder and destination inside the app repository
            if (!IsPathInsideFolder(sourcePath, projectFolder) || !IsPathInsideFolder(destPath, AppImagePath))
            {
                // Only a log entry is written and nothing is copied, so the caller gets "" just as
                // for a missing file.
                Global.Log(String.Format("Audio file path outside of its folder: {0}", RelativeImgPath));
                return "";
            }

            //Create parent folder
            String parentPath = destPath.Substring(0, destPath.Length - Path.GetFileName(destPath).Length).TrimEnd('/');
            // The parent folder is found by removing the file name and then trailing '/' or '\',
            // since destPath may mix both separators.
            String parentPathPure = parentPath.TrimEnd('\\');
            if (!Directory.Exists(parentPathPure))
                Directory.CreateDirectory(parentPathPure);

            //Copy file, overwriting is settled true for sample images because only one image is supplied for each custom/default image with
            //a set of lang clones having same name, accepting overwriting simplify the process (language clones are used in the tft)
            //so overwriting a default image could be useful to make things work better
            File.Copy(sourcePath, destPath, true);

            //Return imported and translated path
            return destPath;
        }//LoadAudioFile

        private static bool IsPathInsideFolder(string path, string baseFolder)
        {
            // Both paths go through Path.GetFullPath, so ".." parts are resolved before the
            // case-insensitive prefix test. The trailing separator on the base keeps D:\prj2\x
            // from counting as inside D:\prj, and an empty base stands for the current directory.
            string fullBase = Path.GetFullPath(String.IsNullOrEmpty(baseFolder) ? "." : baseFolder).TrimEnd('\\', '/') + "\\";
            string fullPath = Path.GetFullPath(path);
            return fullPath.StartsWith(fullBase, StringComparison.OrdinalIgnoreCase);
        }//IsPathInsideFolder
        #endregion

        #region Rotate Display Rect management
        /// <summary>
        /// Derives the shared resolution from the current device and the given rotation, e.g. the
        /// 4.3" panel at 90° becomes 272 by 480 and at 180° stays 480 by 272; any other rotation
        /// value leaves the size unchanged.
        /// </summary>
        public static void RotateDisplayRes(StandardRotations rotation)
        {
            //Rotate-up everything
            if (rotation == LordaLia.Drawing.DisplayRects.StandardRotations._90deg || rotation == LordaLia.Drawing.DisplayRects.StandardRotations._270deg)
            {
                //switcdh between vertical and horizontal resolution
                Global.m_TargetDisplayResolution.Width = DISPLAY_SIZE_H;
                Global.m_TargetDisplayResolution.Height = DISPLAY_SIZE_W;
            }
            else if (rotation == LordaLia.Drawing.DisplayRects.StandardRotations._0deg || rotation == LordaLia.Drawing.DisplayRects.StandardRotations._180deg)
            {
                //Set default horizontal resolution
                Global.m_TargetDisplayResolution.Width = DISPLAY_SIZE_W;
                Global.m_TargetDisplayResolution.Height = DISPLAY_SIZE_H;
            }

            // Rect limits are recomputed for the new size; a failure here is swallowed so the
            // preview update below still runs.
            try { DefaultValues.SetRectLimits(DisplayRects.LAYOUT_STYLE.Style0); }
            catch { }

            // The form preview is rotated last, after the new size is stored; any error is shown
            // to the user instead of being thrown.
            try { Global.AppMainWindow.RotateFormPreview(rotation); }
            catch (Exception ex) { MessageBox.Show(ex.Message, AppTitle, MessageBoxButton.OK, MessageBoxImage.Error); }

        }//RotateDisplayRes
        #endregion

        #region Compression

        //Compresses the files of a folder and of its subfolders into a zip archive
        public static void CompressFolderInZipFile(String sourceDir, string targetName)
        {
            // The folder lists are taken before the archive file exists, so the new zip never
            // lists itself; the archive is written into sourceDir itself as <targetName>.zip.
            String[] directories = Directory.GetDirectories(sourceDir);
            String[] fileNames = Directory.GetFiles(sourceDir);

            // 'using' statements guarantee the stream is closed properly which is a big source
            // of problems otherwise.  Its exception safe as well which is great.
            using (ZipOutputStream s = new ZipOutputStream(File.Create(String.Format("{0}\\{1}.zip", sourceDir, targetName))))
            {
                // Level 9 is SharpZipLib's strongest deflate setting, trading speed for size.
                s.SetLevel(9); // 0 - store only to 9 - means best compression

                _InsertFilesInZip(s, null, fileNames);

                // Only the files directly inside each first-level subfolder are passed on, and
                // _InsertFilesInZip drops every subfolder whose name does not start with sys or
                // font.
                foreach (String folder in directories)
                {
                    fileNames = Directory.GetFiles(folder);
                    _InsertFilesInZip(s, Path.GetFileName(folder), fileNames);
                }//foreach

                // Finish writes the zip central directory; the archive cannot be opened without
                // it.
                s.Finish();
                s.Close();
            }//using
        }//CompressFolderInZipFile


        /// <summary>
        /// A null rootDir means the top level of the archive; for any other rootDir the whole call
        /// does nothing unless the folder name starts with "sys" or "font", matched
        /// case-sensitively.
        /// </summary>
        static void _InsertFilesInZip(ZipOutputStream strmZipOutputStream, String rootDir, String[] fileNames)
        {
            //Only files from sys or font subfolders are included
            if (rootDir != null && !(rootDir.StartsWith("sys") || rootDir.StartsWith("font")))
                return;

            // One 4 KB buffer is reused for every file copied into the archive.
            byte[] buffer = new byte[4096];
            foreach (string file in fileNames)
            {
                //skip zipped files
                if (Path.GetExtension(file) == ".zip" || Path.GetExtension(file).StartsWith(".tar"))
                    continue;

                // Archives are skipped by a case-sensitive test on the extension, so .zip and any
                // .tar... extension are left out while e.g. .ZIP is still added.
                FileStream fileStream = File.OpenRead(file);
                try
                {
                    string entryPath = Path.GetFileName(file);
                    if (rootDir != null)
                        entryPath = String.Format("{0}\\{1}", rootDir, entryPath);

                    ZipEntry entry = new ZipEntry(entryPath);
                    entry.DateTime = System.DateTime.Now;

                    // set Size and the crc, because the information
                    // about the size and crc should be stored in the header
                    // if it is not set it is automatically written in the footer.
                    // (in this case size == crc == -1 in the header)
                    // Some ZIP programs have problems with zip files that don't store
                    // the size and crc in the header.
                    entry.Size = fileStream.Length;

                    strmZipOutputStream.PutNextEntry(entry);

                    StreamUtils.Copy(fileStream, strmZipOutputStream, buffer);
                }//try
                finally { fileStream.Close(); }
            }//foreach
        }//_InsertFilesInZip


        /// <summary>
        /// Reads archivePath when that file exists, otherwise
        /// &lt;targetDir&gt;\&lt;archiveName&gt;.tar.bz2; a missing fallback file makes
        /// File.OpenRead throw before the try block.
        /// </summary>
        public static void ExtractTarBz2FileInFolder(string archiveName, string archivePath, string targetDir, bool listOnly)
        {
            Stream inStream = null;
            if (archivePath != null && File.Exists(archivePath))
                inStream = File.OpenRead(archivePath);
            else
                inStream = File.OpenRead(String.Format("{0}\\{1}.tar.bz2", targetDir, archiveName));

            if (inStream != null)
            {
                try
                {
                    inStream = new BZip2InputStream(inStream);
                    // The bzip2 stream is wrapped first and the tar reader reads from it, so the
                    // data is decompressed as the tar entries are read.
                    TarArchive tarArchive = TarArchive.CreateInputTarArchive(inStream, TarBuffer.DefaultBlockFactor);

                    if (tarArchive != null)
                    {
                        tarArchive.SetKeepOldFiles(false);
                        tarArchive.AsciiTranslate = false;
                        // Entries are unpacked below targetDir with existing files overwritten,
                        // and no prefix is added to their paths.
                        tarArchive.RootPath = targetDir.Replace('\\', '/');
                        tarArchive.PathPrefix = null;
                        tarArchive.SetUserInfo(0, "", 0, "None");

                        // With listOnly set, each entry is reported through ShowTarProgressMessage
                        // and nothing is written to disk; any error while listing or extracting is
                        // swallowed.
                        if (listOnly)
                        {
                            tarArchive.ProgressMessageEvent += new ProgressMessageHandler(ShowTarProgressMessage);
                            tarArchive.ListContents();
                        }
                        else if (targetDir != null)
                            tarArchive.ExtractContents(targetDir);

                        tarArchive.Close();
                    }//if
                }
                catch{}
            }

        }//ExtractTarBz2FileInFolder


        /// <summary>
        /// Writes the entry name and message to the console with no line break; entries with a null
        /// message are not printed.
        /// </summary>
        public static void ShowTarProgressMessage(TarArchive archive, TarEntry entry, string message)
        {
            if (message != null)
            {
                Console.Write(entry.Name + " " + message);
            }
        }//ShowTarProgressMessage


        /// <summary>
        /// Runs the 7za.exe archiver from AppPath hidden, once per item: files, then whole folders
        /// into &lt;targetName&gt;.tar, then bzip2 on that tar, and finally deletes the tar. Each
        /// step waits for the process to exit before the next one starts.
        /// </summary>
        public static void CompressFolderInTarBz2FileUse7zip(string sourceDir, string targetName, String[] pFilesToInsert, String[] pFoldersToInsert, TextLogger logger)
        {
            sourceDir = sourceDir.Replace('/', '\\').TrimEnd('\\');
            logger.Log(String.Format("\nCreating archive {0}.tar.bz2", targetName));

            Process proc = new Process();
            proc.StartInfo.FileName = String.Format("{0}7za.exe", Global.AppPath);
            proc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden;

            if (pFilesToInsert != null)
            {
                foreach (String folder in pFilesToInsert)
                {
                    try
                    {
                        // Only the file name of each entry is used and joined with sourceDir, so
                        // every file to insert must sit directly inside sourceDir.
                        proc.StartInfo.Arguments = String.Format("a -ttar \"{0}\\{1}.tar\" \"{0}\\{2}\"", sourceDir, targetName, Path.GetFileName(folder));
                        proc.Start();
                        proc.WaitForExit();
                    }
                    catch (Exception ex)
                    {
                        logger.Log(String.Format("\t << ERROR >> => a problem occurred inserting {0}\n", folder));
                        Global.Log(String.Format("Error inserting {0} in tar.bz2 => {1}", folder, ex.Message));
                    }
                }//foreach
            }

            if (pFoldersToInsert != null)
            {
                //insert folders integraly, so the extractor will copy entire folders instead of recovering all files singularly
                foreach (String folder in pFoldersToInsert)
                {
                    try
                    {
                        // The trailing backslash after the folder name makes the archiver add the
                        // folder with its whole contents.
                        proc.StartInfo.Arguments = String.Format("a -ttar \"{0}\\{1}.tar\" \"{0}\\{2}\\\"", sourceDir, targetName, Path.GetFileName(folder));
                        proc.Start();
                        proc.WaitForExit();
                    }
                    catch (Exception ex)
                    {
                        logger.Log(String.Format("\t << ERROR >> => a problem occurred inserting {0}\n", folder));
                        Global.Log(String.Format("Error inserting {0} in tar.bz2 => {1}", folder, ex.Message));
                    }
                }//foreach
            }

            //compress the tar in bzip2 format
            try
            {
                // Compresses the finished tar into <targetName>.tar.bz2 next to it; this step
                // needs all insertions above to have finished, which the earlier WaitForExit calls
                // ensure.
                proc.StartInfo.Arguments = String.Format("a -tbzip2 \"{0}\\{1}.tar.bz2\" \"{0}\\{1}.tar\"", sourceDir, targetName);
                proc.Start();
                proc.WaitForExit();
            }
            catch (Exception ex)
            {
                logger.Log(String.Format("\t << ERROR >> => a problem occurred while compressing in bz2 format\n"));
                Global.Log(String.Format("Error compressing {0} in {1} => {2}", sourceDir, targetName, ex.Message));
            }

            // The intermediate tar is deleted even when compression failed; a delete error is only
            // logged.
            try { File.Delete(String.Format("{0}\\{1}.tar", sourceDir, targetName)); }
            catch (Exception ex) { Global.Log(String.Format("Error deleting {0} => {1}", String.Format("{0}\\{1}.tar", sourceDir, targetName), ex.Message)); }
        }//CompressFolderInTarBz2FileUse7zip
        #endregion


        #region Clear working folder
        /// <summary>
        /// Returns true for exactly the six RS485, CAN and serial protocol modes listed; every
        /// other working mode gives false.
        /// </summary>
        public static bool IsSerialWorkingMode(DisplayRects.WorkingModes workingMode)
        {
            switch (workingMode)
            {
                case DisplayRects.WorkingModes.PROTOCOL_RS485:
                case DisplayRects.WorkingModes.PROTOCOL_CAN_W:

                case DisplayRects.WorkingModes.PROTOCOL_CAN_N:
                case DisplayRects.WorkingModes.PROTOCOL_SERIAL_V:
                case DisplayRects.WorkingModes.PROTOCOL_SERIAL_K:
                case DisplayRects.WorkingModes.PROTOCOL_SERIAL_O:
                    return true;

                default: return false;
            }//switch
        }//IsSerialWorkingMode


        /// <summary>
        /// Empties AppRepository at the top level, except for the Media, Audio, DefaultImage* and
        /// Logs folders. Files or folders in use are left in place.
        /// </summary>
        static public void ClearWorkingDirectory()
        {
            //Detect if there's another instance of this editor running, if so
            //cancel clearing and return anyway
            if (Process.GetProcessesByName(Path.GetFileNameWithoutExtension(Assembly.GetEntryAssembly().Location)).Count() > 1)
                return;

            // The check above counts processes with the entry assembly's name, the current one
            // included, so clearing only runs when this is the only running copy.
            try
            {
                // Only files at the top level of the repository are deleted here; files inside the
                // kept folders are not touched.
                string[] fileNames = Directory.GetFiles(AppRepository, "*.*", SearchOption.TopDirectoryOnly);
                foreach (String file in fileNames)
                {
                    try { File.Delete(file); }
                    catch { }//Fail if it is in use
                }

                string[] direcories = Directory.GetDirectories(AppRepository);
                foreach (String path in direcories)
                {
                    String dirName = Path.GetFileName(path);
                    // Folder names are compared case-sensitively, so e.g. a folder named "media"
                    // would be deleted.
                    if (dirName == "Media" || dirName == "Audio" || dirName.StartsWith("DefaultImage") || dirName == "Logs")
                        continue;

                    try { Directory.Delete(path, true); }
                    catch { }//Fail if it is in use
                }
            }
            catch { }
        }//ClearWorkingDirectory
        #endregion

        
        //Init some parameter defined for this program
        public static void InitData()
        {
            //If a language hasn't been selected yet, let the user choose one
            if (Properties.Settings.Default.Language == "")
            {
                // Runs before any strings are loaded, so the selector is initialized without a
                // string manager and proposes "EN".
                WndLanguageSelector wndLang = new WndLanguageSelector();
                wndLang.Icon = Application.Current.MainWindow.Icon;

                //For the moment all texts have same lenght
                wndLang.Width = 538;
                wndLang.Height = 152;

                wndLang.Init(null, new LocLanguages[] { LocLanguages.En, LocLanguages.It, LocLanguages.Fr, LocLanguages.De, LocLanguages.Ru, LocLanguages.Es, LocLanguages.Cz, LocLanguages.Pt });
                Properties.Settings.Default.Language = wndLang.ChooseLanguage("EN", Application.Current.MainWindow);
            }

            //Load strings
            m_Strings.LoadStrings(Properties.Settings.Default.Language, System.AppDomain.CurrentDomain.BaseDirectory);

            //First determine in wich folder REPOSITORY editor will save souurce images and sounds
            m_ImagesImportDirectory = String.Format("{0}/VirtualStore/TFT70/Repository/", Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData).Replace('\\', '/'));

            //check if path exists, otherwise alert user that nothing can be saved
            if (!Directory.Exists(m_ImagesImportDirectory.TrimEnd('/')))
            {
                // The repository folder and the folders below are each created on their own; a
                // failure only shows a message and startup goes on.
                try { Directory.CreateDirectory(m_ImagesImportDirectory.TrimEnd('/')); }
                catch { MessageBox.Show(Strings("ERROR_IO_SECURITY"), AppTitle, MessageBoxButton.OK, MessageBoxImage.Error); }
            }

            //Check if VirtualStore/TFT70/Repository/Audio exists, otherwise alert user that nothing can be saved
            String audioPath = String.Format("{0}\\Audio", m_ImagesImportDirectory.TrimEnd('/'));
            // Audio and Media are also the folders that ClearWorkingDirectory keeps.
            if (!Directory.Exists(audioPath))
            {
                try { Directory.CreateDirectory(audioPath); }
                catch { MessageBox.Show(Strings("ERROR_IO_SECURITY"), AppTitle, MessageBoxButton.OK, MessageBoxImage.Error); }
            }

            //Ensure that analogic clock repository path exists
            if (!Directory.Exists(CustomAnalogueClockPath))
            {
                // The path depends on the device selected at startup, so only that device's
                // AnalogueClock folder is created here.
                try { Directory.CreateDirectory(CustomAnalogueClockPath); }
                catch { MessageBox.Show(Strings("ERROR_IO_SECURITY"), AppTitle, MessageBoxButton.OK, MessageBoxImage.Error); }
            }

            //Check if VirtualStore/TFT70/Repository/Media exists, otherwise alert user that nothing can be saved
            String mediaPath = String.Format("{0}\\Media", m_ImagesImportDirectory.TrimEnd('/'));
            if (!Directory.Exists(mediaPath))
            {
                try { Directory.CreateDirectory(mediaPath); }
                catch { MessageBox.Show(Strings("ERROR_IO_SECURITY"), AppTitle, MessageBoxButton.OK, MessageBoxImage.Error); }
            }

            //Check or create Logs folder:
            String logPath = String.Format("{0}\\Logs", m_ImagesImportDirectory.TrimEnd('/'));
            if (!Directory.Exists(logPath))
            {
                // Log needs this folder, so the Logs folder must exist before the first Log call
                // below.
                try { Directory.CreateDirectory(logPath); }
                catch { MessageBox.Show(Strings("ERROR_IO_SECURITY"), AppTitle, MessageBoxButton.OK, MessageBoxImage.Error); }
            }

            // Gives each session its own log file, e.g. log_<ddMMyyyy>_<hhmmss>.txt; the 12-hour
            // hh lets a morning and an evening start at the same clock time give the same name.
            g_LogFileName = String.Format("log_{0:ddMMyyyy}_{0:hhmmss}.txt", System.DateTime.Now);
            // First log write of the session; it creates the file named just above.
            Global.Log(String.Format("Application started, current language: {0}, device: {1}", Properties.Settings.Default.Language, Properties.Settings.Default.Resolution));

            Dictionary<String, String> dicStrings = m_Strings.Strings;
            // The library is given the resolution currently stored in the field, which is the
            // unrotated 800 by 480 unless RotateDisplayRes has already run, plus the repository
            // used as both image folders and the shared string table.
            LordaLia.Drawing.DisplayRects.Initialization.InitializeLibrary(
                                                                  Global.TargetDisplayResolution.Width,
                                                                  Global.TargetDisplayResolution.Height,
                                                                  Global.MIN_RECT_WIDTH,
                                                                  Global.MIN_RECT_HEIGHT,
                                                                  Global.AppTitle,
                                                                  Global.m_ImagesImportDirectory, Global.m_ImagesImportDirectory, ref dicStrings,
                                                                  Properties.Settings.Default.MaxImageNameLength,
                                                                  Properties.Settings.Default.AllowedCharsInImageName,
                                                                  true,
                                                                  Global.TargetDisplayPixelPitchX,
                                                                  Global.TargetDisplayPixelPitchY);

            // Built with 64 entries; its change events are forwarded to the main window so edits
            // in the table count as document changes.
            m_FloorTable = new ClsFloorTable(64, ClsFloorTable.MIN_FIRST_FLOOR);
            // The handler looks up the main window at event time, so it keeps working when the
            // table outlives the window reference that was current when it was built.
            m_FloorTable.SomeValueChanged += new ClsFloorTable.SomeValueChangedDelegate((TargetDisplayParameter par) => { (Application.Current.MainWindow as MainWindow).SomeDocumentValueChanged(par); });

            // Sized by ServiceMessagesCount for the startup device: 32 on the 7" panel, otherwise
            // 22.
            m_ServiceMessages = new ClsServiceMessages(ServiceMessagesCount);
            m_ServiceMessages.SomeValueChanged += new ClsServiceMessages.SomeValueChangedDelegate((TargetDisplayParameter par) => { (Application.Current.MainWindow as MainWindow).SomeDocumentValueChanged(par); });

            // 1.0 stands for 100% zoom.
            Global.ViewZoom = 1.0f;
        }//InitData

        //Applies new resolution for both from and part, in doing so document is created as new
        //but old strings and content is mantained
        public static void SwitchDisplayResolution(String newResolutionKey)
        {
            //reflect new setting
            Properties.Settings.Default.Resolution = newResolutionKey;

            //Check settings formr & part
            switch (newResolutionKey)
            {
                // Every device-dependent property reads the setting assigned just above, so it
                // must be stored before this UI update and the rebuild below. An unknown key
                // matches no case and leaves this part of the UI unchanged.
                case "TFT28P":
                    {
                        Global.AppMainWindow.tabGroupEmergencyScreen.Visibility = Visibility.Collapsed;
                        Global.AppMainWindow.groupEmergencyScreen.Visibility = Visibility.Collapsed;

                        //Disable add and remove rect buttons => only fixed aout configurations
                        Global.AppMainWindow.btnAddRect.IsEnabled = false;
                        Global.AppMainWindow.btnRemoveRect.IsEnabled = false;
                        Global.AppMainWindow.btnRenameRect.IsEnabled = false;

                        //Reflect menu status
                        Global.AppMainWindow.mnuItemOptionsResolution28.IsChecked = true;
                        Global.AppMainWindow.mnuItemOptionsResolution43.IsChecked = false;
                        Global.AppMainWindow.mnuItemOptionsResolution7.IsChecked = false;


                        //Disable set font size
                        Global.AppMainWindow.mnuItemOptionsConsolleFont.IsEnabled = false;

                        //Hide floor table and checkboxes
                        try { Global.AppMainWindow.ShowFloorDescriptionColumn(false); }
                        catch { }
                    }
                    break;

                case "TFT43P":
                    {
                        Global.AppMainWindow.tabGroupEmergencyScreen.Visibility = Visibility.Collapsed;
                        Global.AppMainWindow.groupEmergencyScreen.Visibility = Visibility.Collapsed;

                        //Disable add and remove rect buttons => only fixed aout configurations
                        Global.AppMainWindow.btnAddRect.IsEnabled = false;
                        Global.AppMainWindow.btnRemoveRect.IsEnabled = false;
                        Global.AppMainWindow.btnRenameRect.IsEnabled = false;

                        //Reflect menu status
                        Global.AppMainWindow.mnuItemOptionsResolution28.IsChecked = false;
                        Global.AppMainWindow.mnuItemOptionsResolution43.IsChecked = true;
                        Global.AppMainWindow.mnuItemOptionsResolution7.IsChecked = false;


                        //Enable set font size
                        Global.AppMainWindow.mnuItemOptionsConsolleFont.IsEnabled = true;

                        //Hide floor table and checkboxes
                        try { Global.AppMainWindow.ShowFloorDescriptionColumn(false); }
                        catch { }
                    }
                    break;

                case "TFT70P":
                    {
                        Global.AppMainWindow.tabGroupEmergencyScreen.Visibility = Visibility.Visible;
                        Global.AppMainWindow.groupEmergencyScreen.Visibility = Visibility.Visible;

                        //Enable add rect button, disable remove and rename
                        Global.AppMainWindow.btnAddRect.IsEnabled = true;
                        Global.AppMainWindow.btnRemoveRect.IsEnabled = false;
                        Global.AppMainWindow.btnRenameRect.IsEnabled = false;

                        //Reflect menu status
                        Global.AppMainWindow.mnuItemOptionsResolution28.IsChecked = false;
                        Global.AppMainWindow.mnuItemOptionsResolution43.IsChecked = false;
                        Global.AppMainWindow.mnuItemOptionsResolution7.IsChecked = true;


                        //Disable set font size
                        Global.AppMainWindow.mnuItemOptionsConsolleFont.IsEnabled = false;

                        //Show floor table and checkboxes
                        try { Global.AppMainWindow.ShowFloorDescriptionColumn(true); }
                        catch { }
                    }
                    break;
            }//switch


            // A second switch on the same key, with labels taken from the
            // DisplayRects.TargetDevices string constants, sets up the floor table and service
            // messages layout.
            switch (newResolutionKey)
            {
                case DisplayRects.TargetDevices.TFT28P:
                    {
                        Global.AppMainWindow.ShowFloorImageColumn(false);
                        Global.AppMainWindow.groupBoxServiceMessages.Visibility = Visibility.Collapsed;
                        // The 2.8" layout gives all height to the floor table: row 1 is a 1-pixel
                        // splitter row and row 2 gets 0 star, hiding the service messages; the
                        // other two devices give row 2 a 0.4 star share.
                        Global.AppMainWindow.tabFloorTableLayoutGrid.RowDefinitions[0].Height = new GridLength(1, GridUnitType.Star);
                        Global.AppMainWindow.tabFloorTableLayoutGrid.RowDefinitions[1].Height = new GridLength(1, GridUnitType.Pixel);
                        Global.AppMainWindow.tabFloorTableLayoutGrid.RowDefinitions[2].Height = new GridLength(0, GridUnitType.Star);

                        Global.AppMainWindow.gsFloorTableServicesSplitter.IsEnabled = false;
                        break;
                    }
                case DisplayRects.TargetDevices.TFT43P:
                    {
                        Global.AppMainWindow.ShowFloorImageColumn(true);
                        Global.AppMainWindow.gsFloorTableServicesSplitter.IsEnabled = true;
                        Global.AppMainWindow.tabFloorTableLayoutGrid.RowDefinitions[0].Height = new GridLength(1, GridUnitType.Star);
                        Global.AppMainWindow.tabFloorTableLayoutGrid.RowDefinitions[1].Height = new GridLength(1, GridUnitType.Pixel);
                        Global.AppMainWindow.tabFloorTableLayoutGrid.RowDefinitions[2].Height = new GridLength(0.4, GridUnitType.Star); ;
                        Global.AppMainWindow.groupBoxServiceMessages.Visibility = Visibility.Visible;
                        break;
                    }
                case DisplayRects.TargetDevices.TFT70P:
                    {
                        Global.AppMainWindow.ShowFloorImageColumn(true);
                        Global.AppMainWindow.gsFloorTableServicesSplitter.IsEnabled = true;
                        Global.AppMainWindow.tabFloorTableLayoutGrid.RowDefinitions[0].Height = new GridLength(1, GridUnitType.Star);
                        Global.AppMainWindow.tabFloorTableLayoutGrid.RowDefinitions[1].Height = new GridLength(1, GridUnitType.Pixel);
                        Global.AppMainWindow.tabFloorTableLayoutGrid.RowDefinitions[2].Height = new GridLength(0.4, GridUnitType.Star); ;
                        Global.AppMainWindow.groupBoxServiceMessages.Visibility = Visibility.Visible;
                        break;
                    }
            }//switch

            try
            {
                // Forces a layout pass so the rows' ActualHeight values hold the new sizes before
                // they are copied onto the group boxes.
                Global.AppMainWindow.gsFloorTableServicesSplitter.UpdateLayout();
                // The copy is skipped while the grid is not measured yet and ActualHeight is still
                // 0.
                if (Global.AppMainWindow.tabFloorTableLayoutGrid.RowDefinitions[0].ActualHeight > 0)
                {
                    Global.AppMainWindow.groupBoxFloorTable.Height = Global.AppMainWindow.tabFloorTableLayoutGrid.RowDefinitions[0].ActualHeight;
                    Global.AppMainWindow.groupBoxServiceMessages.Height = Global.AppMainWindow.tabFloorTableLayoutGrid.RowDefinitions[2].ActualHeight;
                }
            }
            catch { }



            // Everything in this block fails silently; an exception leaves the rest of the rebuild
            // undone with no message.
            try
            {
                //reset to target's device default values
                Global.DefaultValues.LoadStyles(newResolutionKey);

                //restore size rotation mode
                Global.RotateDisplayRes(Global.CurrentDisplayRotation);


                //reload resource manager so that new strings with device specific strings are loaded

                Dictionary<String, String> dicStrings = m_Strings.Strings;
                // Unlike InitData, the library gets the unrotated panel size of the new device
                // here, while TargetDisplayResolution already holds the rotated one set by the
                // RotateDisplayRes call above.
                LordaLia.Drawing.DisplayRects.Initialization.InitializeLibrary(
                                                                      Global.DISPLAY_SIZE_W,
                                                                      Global.DISPLAY_SIZE_H,
                                                                      Global.MIN_RECT_WIDTH,
                                                                      Global.MIN_RECT_HEIGHT,
                                                                      Global.AppTitle,
                                                                      Global.m_ImagesImportDirectory, Global.m_ImagesImportDirectory, ref dicStrings,
                                                                      Properties.Settings.Default.MaxImageNameLength,
                                                                      Properties.Settings.Default.AllowedCharsInImageName,
                                                                      true,
                                                                      Global.TargetDisplayPixelPitchX,
                                                                      Global.TargetDisplayPixelPitchY);


                // New floor table and service list replace the old ones, so anything still holding
                // the previous instances keeps the old data and its event wiring.
                m_FloorTable = new ClsFloorTable(64, ClsFloorTable.MIN_FIRST_FLOOR);
                m_FloorTable.SomeValueChanged += new ClsFloorTable.SomeValueChangedDelegate((TargetDisplayParameter par) => { (Application.Current.MainWindow as MainWindow).SomeDocumentValueChanged(par); });

                // The message count is read after the setting changed, so the new list fits the
                // new device.
                m_ServiceMessages = new ClsServiceMessages(ServiceMessagesCount);
                m_ServiceMessages.SomeValueChanged += new ClsServiceMessages.SomeValueChangedDelegate((TargetDisplayParameter par) => { (Application.Current.MainWindow as MainWindow).SomeDocumentValueChanged(par); });
            }
            catch { }
        }//SwitchDisplayResolution


        /// <summary>
        /// Shared across the editor and null until some other code assigns a text object.
        /// </summary>
        public static DisplayRects.Text.GenericText ConsolleText = null;

        /// <summary>
        /// Brushes for grid row text: disabled rows in dark gray, enabled and special rows in
        /// black.
        /// </summary>
        public static SolidColorBrush GridDisabledRowForeBrush = new SolidColorBrush(Colors.DarkGray);
        public static SolidColorBrush GridEnabledRowForeBrush = new SolidColorBrush(Colors.Black);
        public static SolidColorBrush GridSpecialRowForeBrush = new SolidColorBrush(Colors.Black);

        /// <summary>
        /// Both are created in InitData and recreated in SwitchDisplayResolution; the FloorTable
        /// and ServiceMessages properties return them.
        /// </summary>
        private static ClsFloorTable m_FloorTable = null;
        private static ClsServiceMessages m_ServiceMessages = null;
    }//Global
}
