/*
 * Models the screen saver image rectangle, which carries an activation time and a duration in
 * seconds for every resolution. Save and both Load overloads fill the inherited
 * m_AdditionalEsportableInfo collection with these two fields before the base call, then clear and
 * null it. WriteConfig writes the [RGB565.ScreenSaver] section. It takes the image name from
 * get_ImageName for TFT43P and from the exported names otherwise.
 */
namespace TFTDisplayEditor_7_inches.DisplayRects.Image
{

using System.Text;
using System;
    public class ScreenSaver : BackgroundImageDisplayRect
    {
        //needed on TFT43P
        public int ActivationTimeSec;
        public int DurationTimeSec;

        /// <summary>
        /// The section header and descriptor are fixed here. Used, the rectangle and the images are
        /// exported, the index range is not, and the default path is "/sys/".
        /// </summary>
        public ScreenSaver(LordaLia.Drawing.DisplayRects.DisplayItem itemName, IDX associatedRowIndex, bool testForIntersect, bool usedAsDefault)
            : base(testForIntersect, usedAsDefault)
        {

            m_ItemName = itemName;
            m_AssociatedRowIndex = (int)associatedRowIndex;
            m_strFileSection = "[RGB565.ScreenSaver]";
            m_strMinIdxDescriptor = "";
            m_strMaxIdxDescriptor = "";
            m_strImageDescriptorPrefix = "";
            m_strImageDescriptors[0] = "ID_ScreenSaver_Image";
            m_strDefaultRelImagePath = "/sys/";
            m_bExportUsed = true;
            m_bExportDisplayRect = true;
            m_bExportIdxs = false;
            m_bExportImages = true;
        }

        public override void Save(ref System.IO.TextWriter f, string strPath = "", bool bForceBmpExt = false, bool bForcePngExt = false, bool bRemoveDuplicateNames = false)
        {

            //add the custom fileds
            m_AdditionalEsportableInfo = new Microsoft.VisualBasic.Collection();
            // Each entry is a key=value line built from the current field values, in the order
            // that Load reads them back.
            m_AdditionalEsportableInfo.Add(string.Format("ActivationTimeSec={0}", ActivationTimeSec));
            m_AdditionalEsportableInfo.Add(string.Format("DurationTimeSec={0}", DurationTimeSec));

            base.Save(ref f, strPath, bForceBmpExt, bForcePngExt, bRemoveDuplicateNames);

            m_AdditionalEsportableInfo.Clear();
            m_AdditionalEsportableInfo = null;
        }

        public override void Load(StringBuilder fileContent, string strPath = "")
        {
            //add the custom fileds
            m_AdditionalEsportableInfo = new Microsoft.VisualBasic.Collection();
            // The names take first and second place because the parse below reads positions [1]
            // and [2] of this one-based collection.
            m_AdditionalEsportableInfo.Add("ActivationTimeSec");
            m_AdditionalEsportableInfo.Add("DurationTimeSec");

            base.Load(fileContent, strPath);

            //assign additional values from the custom fields
            try
            {
                // The stored values are parsed from their text form. If a parse throws, the first
                // failure skips every later assignment, so both fields may keep their previous
                // values.
                ActivationTimeSec = int.Parse(m_AdditionalEsportableInfo[1].ToString());
                DurationTimeSec = int.Parse(m_AdditionalEsportableInfo[2].ToString());
            }
            catch { }
            // The collection is dropped after every load so it does not outlive the call.
            m_AdditionalEsportableInfo.Clear();
            m_AdditionalEsportableInfo = null;
        }


        /// <summary>
        /// Follows the same steps as the StringBuilder overload, reading from a TextReader instead.
        /// </summary>
        public override void Load(ref System.IO.TextReader f, string strPath = "")
        {
            //add the custom fileds
            m_AdditionalEsportableInfo = new Microsoft.VisualBasic.Collection();
            m_AdditionalEsportableInfo.Add("ActivationTimeSec");
            m_AdditionalEsportableInfo.Add("DurationTimeSec");

            base.Load(ref f, strPath);

            //assign additional values from the custom fields
            try
            {
                // Because the catch is empty, a failed parse sets no default here, unlike
                // DefaultUserBkGndImage, which falls back to 0 and 5.
                ActivationTimeSec = int.Parse(m_AdditionalEsportableInfo[1].ToString());
                DurationTimeSec = int.Parse(m_AdditionalEsportableInfo[2].ToString());
            }
            catch { }
            m_AdditionalEsportableInfo.Clear();
            m_AdditionalEsportableInfo = null;
        }

        //WriteConfig
        public void WriteConfig(ref System.IO.TextWriter f, string strRelativePath)
        {

            //write the file section
            f.WriteLine("[RGB565.ScreenSaver]");

            f.WriteLine(string.Format("Used={0}", Used));
            // Both times are written whatever the resolution, while DefaultUserBkGndImage writes
            // them only for TFT43P.
            f.WriteLine(string.Format("ActivationTimeSec={0}", ActivationTimeSec));
            f.WriteLine(string.Format("DurationTimeSec={0}", DurationTimeSec));
            f.WriteLine(string.Format("DisplayRect.Left={0}", m_DisplayRect.Left));
            f.WriteLine(string.Format("DisplayRect.Top={0}", m_DisplayRect.Top));
            // Right and Bottom are written minus one, so a stored Bottom of 480 becomes 479.
            f.WriteLine(string.Format("DisplayRect.Right={0}", m_DisplayRect.Right - 1));
            f.WriteLine(string.Format("DisplayRect.Bottom={0}", m_DisplayRect.Bottom - 1));
            string strImageName = "";

            if (Properties.Settings.Default.Resolution == "TFT43P")
            {
                strImageName = get_ImageName(0, "bmp");
            }
            else
            {
                strImageName = m_ExportedImagesNames[0];
            }

            if (strImageName != "")
            {
                // Slashes in the path and the name become backslashes; an empty name writes
                // "ID_ScreenSaver_Image=?" instead.
                f.WriteLine(string.Format("ID_ScreenSaver_Image={0}{1}", strRelativePath.Replace('/', '\\'), strImageName.Replace('/', '\\')));
            }
            else
            {
                f.WriteLine("ID_ScreenSaver_Image=?");
            }
            f.WriteLine();
        }
    }
}
