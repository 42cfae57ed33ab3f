/*
 * Holds the device-wide option values of a project and maps them to and from the key=value lines
 * of a "[MainOption]" section. Which keys are written and read is chosen at each call from
 * Properties.Settings.Default.Resolution, with separate branches for "TFT28P", "TFT43P" and
 * "TFT70P", so that setting must already hold the target resolution before Save, Export or Load
 * runs. Loading reads the section with Utilities.ReadProjectFileSection and then parses each key
 * on its own, replacing any missing or unparsable value with a fixed fallback. LoadDefaultValues
 * does the same parsing into one of two separate default instances kept in m_DefaultOptions.
 */
using System;
using System.Text;
using LordaLia.Drawing.DisplayRects;
using System.IO;
using System.Collections.Specialized;
using LordaLia.Drawing.DisplayRects.Utilities;

namespace TFTDisplayEditor_7_inches.DisplayRects
{
    public class DisplayOptions : IExportableGroup
    {
        /// <summary>
        /// Written and read only under "TFT70P". On load, every other resolution resets it to
        /// PROTOCOL_SERIAL_V, while the constructor starts it at PROTOCOL_DEMO.
        /// </summary>
        public WorkingModes WorkingMode;
        /// <summary>
        /// Stored under ID_TargetLanguage for "TFT43P" and "TFT70P" only. Loading under another
        /// resolution leaves the current value untouched.
        /// </summary>
        public TargetLanguages TargetLanguage;
        /// <summary>
        /// Stored under the key ID_SecondLanguage, for "TFT70P" only. Loading under any other
        /// resolution resets it to Off.
        /// </summary>
        public TargetLanguages TargetLanguage2;
        /// <summary>
        /// Stored under ID_MenuLanguage for "TFT28P" and "TFT70P". Under "TFT43P" it is neither
        /// written nor changed on load.
        /// </summary>
        public TargetLanguages MenuLanguage;
        /// <summary>
        /// Stored under ID_SynthLanguage for "TFT70P" only. Other resolutions keep the value it
        /// already had.
        /// </summary>
        public TargetLanguages SynthLanguage;
        public DisplayLightParams DisplayLight;
        public GongParams Gong;
        /// <summary>
        /// Stored under the key ID_SyntVolume. Save writes it only for "TFT43P" and "TFT70P", while
        /// Export writes it for every resolution except "TFT28P". Loading without the key gives 2.
        /// </summary>
        public int SynthVolume;
        /// <summary>
        /// ScreenSaverActivationTime and ScreenSaverDuration are stored under keys ending in
        /// TimeSec and are used for "TFT43P" only. Loading under another resolution resets them to
        /// 0 and 5.
        /// </summary>
        public int ScreenSaverActivationTime;
        public int ScreenSaverDuration;
        /// <summary>
        /// ContactType and PhasingFloor are written only for "TFT43P" and "TFT70P", but they are
        /// parsed under every resolution. A "TFT28P" file without them therefore loads
        /// NormallyOpened and 0.
        /// </summary>
        public ContactTypes ContactType;
        public Int16 PhasingFloor;
        /// <summary>
        /// StandByLevel and AntiBounceTime are written and read for "TFT28P" only. They keep their
        /// current values when loading under other resolutions.
        /// </summary>
        public int StandByLevel;
        public int AntiBounceTime;

        /// <summary>
        /// Two default instances indexed by forWichOrientation (0 or 1), created lazily by
        /// LoadDefaultValues. A slot stays null until a default file with a [MainOption] section
        /// has been loaded for it.
        /// </summary>
        protected DisplayOptions[] m_DefaultOptions = new DisplayOptions[2];
        /// <summary>
        /// Returns the array itself, so callers see later changes to the slots and can replace
        /// slots in place.
        /// </summary>
        public DisplayOptions[] DefaultOptions
        {
            get
            {
                return m_DefaultOptions;
            }
        }

        /// <summary>
        /// Sets only five fields. The languages, volumes, screen saver times and the DisplayLight
        /// and Gong values keep their type defaults until a load assigns them.
        /// </summary>
        public DisplayOptions()
        {
            WorkingMode = WorkingModes.PROTOCOL_DEMO;
            ContactType = ContactTypes.NormallyOpened;
            PhasingFloor = 0;
            StandByLevel = 0;
            AntiBounceTime = 1;
        }
        #region IExportableGroup Members

        public void Export(ref System.IO.TextWriter f)
        {
            // Export and Save produce nearly the same lines, differing in line order and in where
            // ID_SyntVolume goes. A key change has to be made in both methods.
            string res = Properties.Settings.Default.Resolution;

            // Enum fields are written by name through String.Format, and Enum.Parse in the load
            // code turns that name back into the value.
            f.WriteLine("[MainOption]");
            if (res == "TFT70P")
            {
                f.WriteLine(String.Format("ID_WorkingMode={0}", WorkingMode));
            }
            if (res == "TFT43P" || res == "TFT70P")
            {
                f.WriteLine(String.Format("ID_TargetLanguage={0}", TargetLanguage));
            }
            if (res == "TFT28P")
            {
                f.WriteLine(String.Format("ID_MenuLanguage={0}", MenuLanguage));
            }
            // For "TFT70P" ID_MenuLanguage is written here, after the second language. For
            // "TFT28P" it was written above. Each resolution therefore gets the key at most once.
            if (res == "TFT70P")
            {
                f.WriteLine(String.Format("ID_SecondLanguage={0}", TargetLanguage2));
                f.WriteLine(String.Format("ID_MenuLanguage={0}", MenuLanguage));
                f.WriteLine(String.Format("ID_SynthLanguage={0}", SynthLanguage));
            }
            // "TFT28P" writes its own set and order, including stand-by level and anti-bounce
            // time. The else branch covers "TFT43P", "TFT70P" and any other value of the setting.
            if (res == "TFT28P")
            {
                f.WriteLine(String.Format("ID_GongType={0}", Gong.GongType));
                f.WriteLine(String.Format("ID_GongVolume={0}", Gong.GongVolume));
                f.WriteLine(String.Format("ID_DisplayLight_Level={0}", DisplayLight.Light_Level));
                f.WriteLine(String.Format("ID_StandBy_Level={0}", StandByLevel));
                f.WriteLine(String.Format("ID_DisplayLightAutoTurnOff_Seconds={0}", DisplayLight.AutoTurnOff_Seconds));
                f.WriteLine(String.Format("ID_AntiBounceTime={0}", AntiBounceTime));
            }
            else
            {
                f.WriteLine(String.Format("ID_DisplayLightAutoTurnOff_Seconds={0}", DisplayLight.AutoTurnOff_Seconds));
                f.WriteLine(String.Format("ID_DisplayLight_Level={0}", DisplayLight.Light_Level));
                f.WriteLine(String.Format("ID_GongType={0}", Gong.GongType));
                f.WriteLine(String.Format("ID_GongVolume={0}", Gong.GongVolume));
                f.WriteLine(String.Format("ID_SyntVolume={0}", SynthVolume));
            }
            if (res == "TFT43P")
            {
                f.WriteLine(String.Format("ID_ScreenSaverActivationTimeSec={0}", ScreenSaverActivationTime));
                f.WriteLine(String.Format("ID_ScreenSaverDurationTimeSec={0}", ScreenSaverDuration));
            }
            if (res == "TFT43P" || res == "TFT70P")
            {
                f.WriteLine(String.Format("ID_ContactType={0}", ContactType));
                f.WriteLine(String.Format("ID_PhasingFloor={0}", PhasingFloor));
            }
            // The blank line ends the section before the next group is written.
            f.WriteLine();
        }

        /// <summary>
        /// Returns without changing any field when the text has no [MainOption] section. Otherwise
        /// every field handled for the current resolution is reassigned, either from the file or
        /// from a fallback.
        /// </summary>
        public void Load(StringBuilder fileContent, string strPath = "")
        {
            NameValueCollection parameters = Utilities.ReadProjectFileSection(fileContent, "[MainOption]");
            if (parameters == null) return;

            ApplyLoadedParams(parameters);

            parameters.Clear();
        }

        public void Load(ref TextReader f, string strPath = "")
        {
        }

        #endregion
        public void LoadTempFile(StringBuilder fileContent)
        {
        }

        public void LoadTempFile(ref TextReader f)
        {

        }

        /// <summary>
        /// Writes the same keys as Export, with a different order for ID_SyntVolume. For a
        /// resolution setting that is none of the three named values, Export writes ID_SyntVolume
        /// and Save does not.
        /// </summary>
        public void Save(ref TextWriter f, string strPath = "", bool bForceBmpExt = false, bool bForcePngExt = false, bool bRemoveDuplicateNames = false)
        {
            string res = Properties.Settings.Default.Resolution;

            f.WriteLine("[MainOption]");
            if (Properties.Settings.Default.Resolution == "TFT70P")
            {
                f.WriteLine(String.Format("ID_WorkingMode={0}", WorkingMode));
            }
            if (res == "TFT43P" || res == "TFT70P")
            {
                f.WriteLine(String.Format("ID_TargetLanguage={0}", TargetLanguage));
            }
            if (res == "TFT28P")
            {
                f.WriteLine(String.Format("ID_MenuLanguage={0}", MenuLanguage));
            }
            if (res == "TFT70P")
            {
                f.WriteLine(String.Format("ID_SecondLanguage={0}", TargetLanguage2));
                f.WriteLine(String.Format("ID_MenuLanguage={0}", MenuLanguage));
                f.WriteLine(String.Format("ID_SynthLanguage={0}", SynthLanguage));
            }

            if (res == "TFT28P")
            {
                f.WriteLine(String.Format("ID_GongType={0}", Gong.GongType));
                f.WriteLine(String.Format("ID_GongVolume={0}", Gong.GongVolume));
                f.WriteLine(String.Format("ID_DisplayLight_Level={0}", DisplayLight.Light_Level));
                f.WriteLine(String.Format("ID_StandBy_Level={0}", StandByLevel));
                f.WriteLine(String.Format("ID_DisplayLightAutoTurnOff_Seconds={0}", DisplayLight.AutoTurnOff_Seconds));
                f.WriteLine(String.Format("ID_AntiBounceTime={0}", AntiBounceTime));
            }
            else
            {
                f.WriteLine(String.Format("ID_DisplayLightAutoTurnOff_Seconds={0}", DisplayLight.AutoTurnOff_Seconds));
                f.WriteLine(String.Format("ID_DisplayLight_Level={0}", DisplayLight.Light_Level));
                f.WriteLine(String.Format("ID_GongType={0}", Gong.GongType));
                f.WriteLine(String.Format("ID_GongVolume={0}", Gong.GongVolume));
            }
            if (Properties.Settings.Default.Resolution == "TFT43P")
            {
                f.WriteLine(String.Format("ID_ScreenSaverActivationTimeSec={0}", ScreenSaverActivationTime));
                f.WriteLine(String.Format("ID_ScreenSaverDurationTimeSec={0}", ScreenSaverDuration));

            }
            if (res == "TFT43P" || res == "TFT70P")
            {
                f.WriteLine(String.Format("ID_SyntVolume={0}", SynthVolume));
                f.WriteLine(String.Format("ID_ContactType={0}", ContactType));
                f.WriteLine(String.Format("ID_PhasingFloor={0}", PhasingFloor));
            }
            f.WriteLine();
        }

        public void SaveTempFile(ref TextWriter f)
        {
        }

        /// <summary>
        /// Each key is parsed inside its own try, so a bad or missing value never stops the rest. A
        /// missing key makes parameters[key] return null, and Enum.Parse, int.Parse and Int16.Parse
        /// all throw on null, so the catch supplies the fallback. Enum.Parse also accepts number
        /// text, so "7" loads as value 7 even if no name has that value.
        /// </summary>
        private void ApplyLoadedParams(NameValueCollection parameters)
        {
            string res = Properties.Settings.Default.Resolution;

            // Reset first so that any resolution other than "TFT70P" ends with PROTOCOL_SERIAL_V
            // rather than the value from an earlier load.
            WorkingMode = WorkingModes.PROTOCOL_SERIAL_V;
            if (res == "TFT70P")
            {
                try
                {
                    WorkingMode = (WorkingModes)Enum.Parse(typeof(WorkingModes), parameters["ID_WorkingMode"]);
                }
                catch
                {
                    WorkingMode = WorkingModes.PROTOCOL_SERIAL_V;
                }
            }
            if (res == "TFT43P" || res == "TFT70P")
            {
                try
                {
                    TargetLanguage = (TargetLanguages)Enum.Parse(typeof(TargetLanguages), parameters["ID_TargetLanguage"]);
                }
                catch
                {
                    TargetLanguage = TargetLanguages.En;
                }
            }
            if (res == "TFT28P")
            {
               try
                {
                    MenuLanguage = (TargetLanguages)Enum.Parse(typeof(TargetLanguages), parameters["ID_MenuLanguage"]);
                }
                catch
                {
                   MenuLanguage = TargetLanguages.En;
                }              
            }
            // Reset the same way, so only "TFT70P" can end with a second language other than Off.
            TargetLanguage2 = TargetLanguages.Off;
            if (res == "TFT70P")
            {
                try
                {
                    TargetLanguage2 = (TargetLanguages)Enum.Parse(typeof(TargetLanguages), parameters["ID_SecondLanguage"]);
                }
                catch
                {
                    TargetLanguage2 = TargetLanguages.Off;
                }
                try
                {
                    MenuLanguage = (TargetLanguages)Enum.Parse(typeof(TargetLanguages), parameters["ID_MenuLanguage"]);
                }
                catch
                {
                    MenuLanguage = TargetLanguages.En;
                }
                try
                {
                    SynthLanguage = (TargetLanguages)Enum.Parse(typeof(TargetLanguages), parameters["ID_SynthLanguage"]);
                }
                catch
                {
                    SynthLanguage = TargetLanguages.En;
                }
            }
            // The display light and gong values are parsed for every resolution, because every
            // Save branch writes them. The fallbacks are 300 for auto turn-off, 60 for light
            // level, and TYPE0 and 3 for the gong.
            try
            {
                DisplayLight.AutoTurnOff_Seconds = int.Parse(parameters["ID_DisplayLightAutoTurnOff_Seconds"]);
            }
            catch
            {
                DisplayLight.AutoTurnOff_Seconds = 300;
            }
            try
            {
                DisplayLight.Light_Level = int.Parse(parameters["ID_DisplayLight_Level"]);
            }
            catch
            {
                DisplayLight.Light_Level = 60;
            }
            try
            {
                Gong.GongType = (GongTypes)Enum.Parse(typeof(GongTypes), parameters["ID_GongType"]);
            }
            catch
            {
                Gong.GongType = GongTypes.TYPE0;
            }
            try
            {
                // Int16.Parse throws OverflowException for text outside -32768..32767, such as
                // "40000", so such a value also becomes 3.
                Gong.GongVolume = Int16.Parse(parameters["ID_GongVolume"]);
            }
            catch
            {
                Gong.GongVolume = 3;
            }
            if (res == "TFT28P")
            {
                try
                {
                    StandByLevel = int.Parse(parameters["ID_StandBy_Level"]);
                }
                catch
                {
                    StandByLevel = 0;
                }
                try
                {
                    AntiBounceTime = int.Parse(parameters["ID_AntiBounceTime"]);
                }
                catch
                {
                    // The fallback here is 0, while the constructor starts AntiBounceTime at 1.
                    AntiBounceTime = 0;
                }
            }
            // Preset before the branch so resolutions other than "TFT43P" always end with 0 and 5.
            ScreenSaverActivationTime = 0;
            ScreenSaverDuration = 5;
            if (res == "TFT43P")
            {
                try
                {
                    ScreenSaverActivationTime = int.Parse(parameters["ID_ScreenSaverActivationTimeSec"]);
                }
                catch
                {
                    ScreenSaverActivationTime = 0;
                }
                try
                {
                    ScreenSaverDuration = int.Parse(parameters["ID_ScreenSaverDurationTimeSec"]);
                }
                catch
                {
                    ScreenSaverDuration = 5;
                }
            }
            // Parsed under every resolution. A file written by Save under "TFT28P" has no such
            // key, so it loads 2.
            try
            {
                SynthVolume = int.Parse(parameters["ID_SyntVolume"]);
            }
            catch
            {
                SynthVolume = 2;
            }
            try
            {
                ContactType = (ContactTypes)Enum.Parse(typeof(ContactTypes), parameters["ID_ContactType"]);
            }
            catch
            {
                ContactType = ContactTypes.NormallyOpened;
            }
            try
            {
                // PhasingFloor is Int16, so text such as "40000" overflows and the value becomes
                // 0.
                PhasingFloor = Int16.Parse(parameters["ID_PhasingFloor"]);
            }
            catch
            {
                PhasingFloor = 0;
            }
        }

        /// <summary>
        /// Same parsing and fallbacks as ApplyLoadedParams, but applied to
        /// m_DefaultOptions[forWichOrientation] instead of this object, so key or fallback changes
        /// must be made in both places. forWichOrientation must be 0 or 1, or the indexing throws
        /// IndexOutOfRangeException. Without a [MainOption] section the method returns before the
        /// slot is created.
        /// </summary>
        public void LoadDefaultValues(StringBuilder defaultPrjContent, int forWichOrientation)
        {
            NameValueCollection parameters = Utilities.ReadProjectFileSection(defaultPrjContent, "[MainOption]");
            if (parameters == null) return;
            // A second call for the same orientation reuses the instance. Fields that are not
            // reset below, such as StandByLevel outside "TFT28P", keep the values from the earlier
            // call.
            if (m_DefaultOptions[forWichOrientation] == null) m_DefaultOptions[forWichOrientation] = new DisplayOptions();
            DisplayOptions dOpt = m_DefaultOptions[forWichOrientation];
            string res = Properties.Settings.Default.Resolution;

            dOpt.WorkingMode = WorkingModes.PROTOCOL_SERIAL_V;
            if (res == "TFT70P")
            {
                try
                {
                    dOpt.WorkingMode = (WorkingModes)Enum.Parse(typeof(WorkingModes), parameters["ID_WorkingMode"]);
                }
                catch
                {
                    dOpt.WorkingMode = WorkingModes.PROTOCOL_SERIAL_V;
                }
            }
            if (res == "TFT43P" || res == "TFT70P")
            {
                try
                {
                    dOpt.TargetLanguage = (TargetLanguages)Enum.Parse(typeof(TargetLanguages), parameters["ID_TargetLanguage"]);
                }
                catch
                {
                    dOpt.TargetLanguage = TargetLanguages.En;
                }
            }

            if (res == "TFT28P")
            {
               try
                {
                    dOpt.MenuLanguage = (TargetLanguages)Enum.Parse(typeof(TargetLanguages), parameters["ID_MenuLanguage"]);
                }
                catch
                {
                   dOpt.MenuLanguage = TargetLanguages.En;
                }  
            
            }
            
            dOpt.TargetLanguage2 = TargetLanguages.Off;
            if (res == "TFT70P")
            {
                try
                {
                    dOpt.TargetLanguage2 = (TargetLanguages)Enum.Parse(typeof(TargetLanguages), parameters["ID_SecondLanguage"]);
                }
                catch
                {
                    dOpt.TargetLanguage2 = TargetLanguages.Off;
                }
                try
                {
                    dOpt.MenuLanguage = (TargetLanguages)Enum.Parse(typeof(TargetLanguages), parameters["ID_MenuLanguage"]);
                }
                catch
                {
                    dOpt.MenuLanguage = TargetLanguages.En;
                }
                try
                {
                    dOpt.SynthLanguage = (TargetLanguages)Enum.Parse(typeof(TargetLanguages), parameters["ID_SynthLanguage"]);
                }
                catch
                {
                    dOpt.SynthLanguage = TargetLanguages.En;
                }
            }
            try
            {
                dOpt.DisplayLight.AutoTurnOff_Seconds = int.Parse(parameters["ID_DisplayLightAutoTurnOff_Seconds"]);
            }
            catch
            {
                dOpt.DisplayLight.AutoTurnOff_Seconds = 300;
            }
            try
            {
                dOpt.DisplayLight.Light_Level = int.Parse(parameters["ID_DisplayLight_Level"]);
            }
            catch
            {
                dOpt.DisplayLight.Light_Level = 60;
            }
            try
            {
                dOpt.Gong.GongType = (GongTypes)Enum.Parse(typeof(GongTypes), parameters["ID_GongType"]);
            }
            catch
            {
                dOpt.Gong.GongType = GongTypes.TYPE0;
            }
            try
            {
                dOpt.Gong.GongVolume = Int16.Parse(parameters["ID_GongVolume"]);
            }
            catch
            {
                dOpt.Gong.GongVolume = 3;
            }
            if (res == "TFT28P")
            {
                try
                {
                    dOpt.StandByLevel = int.Parse(parameters["ID_StandBy_Level"]);
                }
                catch
                {
                    dOpt.StandByLevel = 0;
                }
                try
                {
                    dOpt.AntiBounceTime = int.Parse(parameters["ID_AntiBounceTime"]);
                }
                catch
                {
                    dOpt.AntiBounceTime = 0;
                }
            }
            dOpt.ScreenSaverActivationTime = 0;
            dOpt.ScreenSaverDuration = 5;
            if (res == "TFT43P")
            {
                try
                {
                    dOpt.ScreenSaverActivationTime = int.Parse(parameters["ID_ScreenSaverActivationTimeSec"]);
                }
                catch
                {
                    dOpt.ScreenSaverActivationTime = 0;
                }
                try
                {
                    dOpt.ScreenSaverDuration = int.Parse(parameters["ID_ScreenSaverDurationTimeSec"]);
                }
                catch
                {
                    dOpt.ScreenSaverDuration = 5;
                }
            }
            try
            {
                dOpt.SynthVolume = int.Parse(parameters["ID_SyntVolume"]);
            }
            catch
            {
                dOpt.SynthVolume = 2;
            }
            try
            {
                dOpt.ContactType = (ContactTypes)Enum.Parse(typeof(ContactTypes), parameters["ID_ContactType"]);
            }
            catch
            {
                dOpt.ContactType = ContactTypes.NormallyOpened;
            }
            try
            {
                dOpt.PhasingFloor = Int16.Parse(parameters["ID_PhasingFloor"]);
            }
            catch
            {
                dOpt.PhasingFloor = 0;
            }
            parameters.Clear();
        }
    }
}
