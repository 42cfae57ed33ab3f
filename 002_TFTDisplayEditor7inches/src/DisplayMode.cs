using System;
using System.Text;
using System.IO;
using System.Collections.Specialized;
using LordaLia.Drawing.DisplayRects;
using TFTDisplayEditor_7_inches.DisplayRects;

namespace TFTDisplayEditor_7_inches
{
    /// <summary>
    /// Holds the [Mode] section of a project: how the LCD is mounted (rotation), the layout style and,
    /// for the 2.8" and 4.3" devices, the working mode written into configN.ini. The other device
    /// options are in DisplayOptions.
    /// </summary>
    public class DisplayMode : IExportableGroup
    {
        /// <summary>
        /// Orientation indexes of the per-orientation defaults (forWichOrientation).
        /// </summary>
        public const int HORIZONTAL = 0;
        public const int VERTICAL = 1;

        public StandardRotations LCDRotation;
        public LAYOUT_STYLE ID_Style;

        /// <summary>
        /// The working mode of a 2.8" or 4.3" device. It is copied from the main options just before
        /// the export and the save, and back on load, since those devices keep it in this section
        /// and not in [MainOption].
        /// </summary>
        public WorkingModes WorkingMode43;

        /// <summary>
        /// The default working modes by orientation, read from the default projects by
        /// LoadDefaultValues.
        /// </summary>
        public WorkingModes[] DefaultWorkingMode28 = new WorkingModes[] { WorkingModes.PROTOCOL_SERIAL_V, WorkingModes.PROTOCOL_SERIAL_V };
        public WorkingModes[] DefaultWorkingMode43 = new WorkingModes[] { WorkingModes.PROTOCOL_SERIAL_V, WorkingModes.PROTOCOL_SERIAL_V };

        public DisplayMode()
        {
            LCDRotation = StandardRotations._0deg;
            ID_Style = LAYOUT_STYLE.Style0;
            WorkingMode43 = WorkingModes.PROTOCOL_SERIAL_V;
        }

        #region IExportableGroup Members

        /// <summary>
        /// The rotation is written in degrees (0, 90, 180, 270). Only the 2.8" and 4.3" devices get
        /// ID_WorkingMode here; the 7" device has it in [MainOption].
        /// </summary>
        public void Export(ref TextWriter f)
        {
            string res = Properties.Settings.Default.Resolution;

            f.WriteLine("[Mode]");
            f.WriteLine(String.Format("ID_LCDRotation={0}", (int)LCDRotation * 90));
            f.WriteLine(String.Format("ID_Style={0}", ID_Style));
            if (res == "TFT28P" || res == "TFT43P")
            {
                f.WriteLine(String.Format("ID_WorkingMode={0}", WorkingMode43));
            }
            f.WriteLine();
        }

        public void Save(ref TextWriter f, string strPath = "", bool bForceBmpExt = false, bool bForcePngExt = false, bool bRemoveDuplicateNames = false)
        {
            Export(ref f);
        }

        /// <summary>
        /// A missing section leaves every value as it is; a missing or bad key keeps its current
        /// value.
        /// </summary>
        public void Load(StringBuilder fileContent, string strPath = "")
        {
            NameValueCollection parameters = LordaLia.Drawing.DisplayRects.Utilities.Utilities.ReadProjectFileSection(fileContent, "[Mode]");
            if (parameters == null) return;

            try
            {
                LCDRotation = (StandardRotations)(int.Parse(parameters["ID_LCDRotation"]) / 90);
            }
            catch
            {
            }
            try
            {
                ID_Style = (LAYOUT_STYLE)Enum.Parse(typeof(LAYOUT_STYLE), parameters["ID_Style"]);
            }
            catch
            {
            }
            try
            {
                WorkingMode43 = (WorkingModes)Enum.Parse(typeof(WorkingModes), parameters["ID_WorkingMode"]);
            }
            catch
            {
            }

            parameters.Clear();
        }

        public void Load(ref TextReader f, string strPath = "")
        {
        }

        public void LoadTempFile(StringBuilder fileContent)
        {
        }

        public void LoadTempFile(ref TextReader f)
        {
        }

        public void SaveTempFile(ref TextWriter f)
        {
        }

        #endregion

        /// <summary>
        /// Takes the working mode of the default project of one orientation as the default of the
        /// current device; without the key the default stays PROTOCOL_SERIAL_V.
        /// </summary>
        public void LoadDefaultValues(StringBuilder defaultPrjContent, int forWichOrientation)
        {
            NameValueCollection parameters = LordaLia.Drawing.DisplayRects.Utilities.Utilities.ReadProjectFileSection(defaultPrjContent, "[Mode]");
            if (parameters == null) return;

            WorkingModes defaultMode = WorkingModes.PROTOCOL_SERIAL_V;
            try
            {
                defaultMode = (WorkingModes)Enum.Parse(typeof(WorkingModes), parameters["ID_WorkingMode"]);
            }
            catch
            {
            }

            if (Properties.Settings.Default.Resolution == "TFT28P")
                DefaultWorkingMode28[forWichOrientation] = defaultMode;
            else if (Properties.Settings.Default.Resolution == "TFT43P")
                DefaultWorkingMode43[forWichOrientation] = defaultMode;

            parameters.Clear();
        }
    }
}
