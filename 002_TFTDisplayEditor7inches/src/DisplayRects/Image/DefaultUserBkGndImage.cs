/*
 * Models the default user background image as a rectangle that is saved to and loaded from a
 * project text, with two extra values, activation time and duration, handled only when the
 * Resolution setting is "TFT43P". Save and Load fill the inherited m_AdditionalEsportableInfo
 * collection, call the base method, then clear and null the collection. LoadDefaultValues keeps a
 * default for each value per orientation. WriteConfig writes a config section with Used, the
 * rectangle with inclusive right and bottom edges, and the image path.
 */
namespace TFTDisplayEditor_7_inches.DisplayRects.Image
{
using System;
using System.Collections.Specialized;
using System.Text;
using TFTDisplayEditor_7_inches;

    public class DefaultUserBkGndImage : BackgroundImageDisplayRect
    {
        //needed on TFT43P
        public int ActivationTime { get; set; }
        public int Duration { get; set; }
        /// <summary>
        /// Holds one default per orientation, indexed by the forWichOrientation argument of
        /// LoadDefaultValues, so only indexes 0 and 1 fit.
        /// </summary>
        protected int[] m_DefaultActivationTime = new int[2];
        public int[] DefaultActivationTime
        {
            get { return m_DefaultActivationTime; }
        }
        protected int[] m_DefaultDuration = new int[2];
        public int[] DefaultDuration
        {
            get { return m_DefaultDuration; }
        }
        

        /// <summary>
        /// The section header and image descriptor come from the arguments. Used, the rectangle and
        /// the images are exported, the index range is not, and the default image path is "/sys/".
        /// </summary>
        public DefaultUserBkGndImage(LordaLia.Drawing.DisplayRects.DisplayItem itemName, IDX associatedRowIndex, bool testForIntersect, string fileSectionHeader, string imageDescriptor, bool usedAsDefault)
            : base(testForIntersect, usedAsDefault)
        {

            m_ItemName = itemName;
            m_AssociatedRowIndex = (int)associatedRowIndex;
            m_strFileSection = fileSectionHeader;
            m_strMinIdxDescriptor = "";
            m_strMaxIdxDescriptor = "";
            m_strImageDescriptorPrefix = "";
            m_strImageDescriptors[0] = imageDescriptor;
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
            // The collection is created on every call but filled only for TFT43P, so other
            // resolutions pass an empty collection to the base save.
            if (Properties.Settings.Default.Resolution == "TFT43P")
            {
                //add the custom fields
                m_AdditionalEsportableInfo.Add(string.Format("ActivationTimeSec={0}", ActivationTime));
                m_AdditionalEsportableInfo.Add(string.Format("DurationTimeSec={0}", Duration));
            }

            base.Save(ref f, strPath, bForceBmpExt, bForcePngExt, bRemoveDuplicateNames);

            // Clearing and nulling afterwards leaves the field unset, so the next Save or Load
            // builds its own entries.
            m_AdditionalEsportableInfo.Clear();
            m_AdditionalEsportableInfo = null;
        }

        public override void Load(System.Text.StringBuilder fileContent, string strPath = "")
        {
            //add the custom fileds
            if (Properties.Settings.Default.Resolution == "TFT43P")
            {
                // The names are added in this order because the parsing below reads them back by
                // position.
                m_AdditionalEsportableInfo = new Microsoft.VisualBasic.Collection();
                m_AdditionalEsportableInfo.Add("ActivationTimeSec");
                m_AdditionalEsportableInfo.Add("DurationTimeSec");
            }

            base.Load(fileContent, strPath);

            //assign additional values from the custom fields
            if (Properties.Settings.Default.Resolution == "TFT43P")
            {
                try
                {
                    // Microsoft.VisualBasic.Collection counts from one, so [1] is the first entry,
                    // ActivationTimeSec. Text that does not parse, such as the bare name itself,
                    // sets the value to 0.
                    ActivationTime = int.Parse(m_AdditionalEsportableInfo[1].ToString());
                }
                catch
                {
                    ActivationTime = 0;
                }
                try
                {
                    // Item [2] is DurationTimeSec, and text that does not parse gives a duration
                    // of 5.
                    Duration = int.Parse(m_AdditionalEsportableInfo[2].ToString());
                }
                catch
                {
                    Duration = 5;
                }
                m_AdditionalEsportableInfo.Clear();
                m_AdditionalEsportableInfo = null;
            }
        }

        public override NameValueCollection LoadDefaultValues(StringBuilder defaultPrjContent, int forWichOrientation)
        {
            NameValueCollection nvcResult = base.LoadDefaultValues(defaultPrjContent, forWichOrientation);

            // The defaults 0 and 5 are set before parsing, so a missing key keeps them and a bad
            // value resets to the same numbers.
            m_DefaultActivationTime[forWichOrientation] = 0;
            m_DefaultDuration[forWichOrientation] = 5;

            if (nvcResult != null)
            {
                if (nvcResult["ActivationTimeSec"] != null)
                {
                    try
                    {
                        m_DefaultActivationTime[forWichOrientation] = int.Parse(nvcResult["ActivationTimeSec"]);
                    }
                    catch
                    {
                        m_DefaultActivationTime[forWichOrientation] = 0;
                    }
                }
                if (nvcResult["DurationTimeSec"] != null)
                {
                    try
                    {
                        m_DefaultDuration[forWichOrientation] = int.Parse(nvcResult["DurationTimeSec"]);
                    }
                    catch
                    {
                        m_DefaultDuration[forWichOrientation] = 5;
                    }
                }
                nvcResult.Clear();
            }
            // The parsed values live only in the two default arrays. The base result is cleared
            // and the caller receives null.
            return null;
        }

        public void WriteConfig(ref System.IO.TextWriter f, string strRelativePath)
        {
            string fieldId, fieldVal;

            f.WriteLine(m_strFileSection);

            f.WriteLine(string.Format("Used={0}", Used));
            if (Properties.Settings.Default.Resolution == "TFT43P")
            {
                f.WriteLine(string.Format("ActivationTimeSec={0}", ActivationTime));
                f.WriteLine(string.Format("DurationTimeSec={0}", Duration));
            }

            f.WriteLine(string.Format("DisplayRect.Left={0}", m_DisplayRect.Left));
            f.WriteLine(string.Format("DisplayRect.Top={0}", m_DisplayRect.Top));
            // Right and Bottom are written one less than stored, so a stored Right of 800 is
            // written as 799.
            f.WriteLine(string.Format("DisplayRect.Right={0}", m_DisplayRect.Right - 1));
            f.WriteLine(string.Format("DisplayRect.Bottom={0}", m_DisplayRect.Bottom - 1));

            fieldId = "ID_DefaultUserBkGnd_Image";
            fieldVal = "";

            // For TFT43P the key is fixed and the name comes from get_ImageName with a bmp
            // extension. Otherwise the key is the constructor's descriptor and the name is the
            // first exported image name.
            if (Properties.Settings.Default.Resolution == "TFT43P")
            {
                fieldId = "ID_DefaultUserBkGnd_Image";
                fieldVal = get_ImageName(0, "bmp");
            }
            else
            {
                fieldId = m_strImageDescriptors[0];
                fieldVal = m_ExportedImagesNames[0];
            }

            if (fieldVal != "")
            {
                // Forward slashes become backslashes in both parts, so "img/" and "sys/bg.bmp"
                // give "img\sys\bg.bmp".
                f.WriteLine(string.Format("{0}={1}{2}", fieldId, strRelativePath.Replace('/', '\\'), fieldVal.Replace('/', '\\')));
            }
            else
            {
                // An empty name is written as a question mark.
                f.WriteLine(string.Format("{0}=?", fieldId));
            }
            f.WriteLine();
        }
    }
}
