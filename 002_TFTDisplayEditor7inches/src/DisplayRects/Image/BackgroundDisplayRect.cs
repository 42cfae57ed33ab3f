/*
 * Keeps the fixed background settings: a set of image slots plus a fill color, a link-to-floor
 * flag and a slide-show interval, all saved in the section "[RGB565.FixedBkGndImage]". The three
 * extra values pass through m_AdditionalEsportableInfo. Save and both Load overloads fill it just
 * before calling the base class and set it back to null right after. WriteConfig writes a separate
 * "[RGB565.Background]" section, with the color converted to a 16-bit RGB565 value.
 * LoadDefaultValues keeps per-orientation defaults in three arrays of two slots.
 */
using System;
using System.Text;
using LordaLia.Drawing.DisplayRects;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using LordaLia.Forms;
using System.Collections.Specialized;
using LordaLia.Drawing.DisplayRects.Utilities;
using Microsoft.VisualBasic;

namespace TFTDisplayEditor_7_inches.DisplayRects.Image
{
    public class BackgroundDisplayRect : BackgroundImageDisplayRect
    {
        /// <summary>
        /// Written to the project section on every save. WriteConfig leaves it out for "TFT28P".
        /// </summary>
        public bool LinkToFloor = true;

        private Color m_Color;
        public Color Color
        {
            get
            {
                return m_Color;
            }
        }
        /// <summary>
        /// Color has no setter, so changes go through this method, as SelectColor does.
        /// </summary>
        public void setColor(Color value)
        {
            m_Color = value;
        }

        /// <summary>
        /// Per-orientation defaults, index 0 or 1, filled by LoadDefaultValues.
        /// </summary>
        protected Color[] m_DefaultColor = new Color[2];
        protected bool[] m_DefaultLinkToFloor = new bool[2];
        protected int[] m_DefaultSlideShowTime = new int[2];

        /// <summary>
        /// Four upper-case hex digits with a 0x prefix, for example "0xFC00". WriteConfig uses it
        /// for BkGnd_Color.
        /// </summary>
        public string ColorDesc16
        {
            get
            {
                return String.Format("0x{0:X4}", Color16);
            }
        }
        /// <summary>
        /// Scales each 8-bit channel to 5, 6 and 5 bits and packs red into bits 11-15, green into
        /// 5-10 and blue into 0-4; alpha is dropped. For (255,128,0): R = round(255*31/255) = 31, G
        /// = round(128*63/255) = round(31.6) = 32, B = 0, giving 31*2048 + 32*32 = 64512 = 0xFC00.
        /// White packs to 65535, which still fits UInt16.
        /// </summary>
        public UInt16 Color16
        {
            get
            {
                int R = (int)(Math.Round((m_Color.R * 31.0) / 255));
                int G = (int)(Math.Round((m_Color.G * 63.0) / 255));
                int B = (int)(Math.Round((m_Color.B * 31.0) / 255));
                return (UInt16)(R * Math.Pow(2,11) + G * Math.Pow(2,5) + B);
            }
        }

        /// <summary>
        /// Loaded from FixedBkGnd_SlideShowInterval. It falls back to 3 when loading a project and
        /// to 0 when reading defaults.
        /// </summary>
        public int SlideShowTime;

        public Color[] DefaultColor
        {
            get
            {
                return m_DefaultColor;
            }
        }
        public bool[] DefaultLinkToFloor
        {
            get
            {
                return m_DefaultLinkToFloor;
            }
        }
        public int[] DefaultSlideShowTime
        {
            get
            {
                return m_DefaultSlideShowTime;
            }
        }
        /// <summary>
        /// A non-empty descriptor prefix with an empty first entry in m_strImageDescriptors selects
        /// numbered keys in the base temp-file code, for example ID_FixedBkGnd_Image2 for slot 2.
        /// </summary>
        public BackgroundDisplayRect(DisplayItem itemName, IDX associatedRowIndex, bool testForIntersect, bool usedAsDefault)
            : base(testForIntersect, usedAsDefault)
        {
            m_ItemName = itemName;
            m_AssociatedRowIndex = (int)associatedRowIndex;
            m_strFileSection = "[RGB565.FixedBkGndImage]";
            m_strMinIdxDescriptor = "MinIdx_FixedBkGnd";
            m_strMaxIdxDescriptor = "MaxIdx_FixedBkGnd";
            m_strImageDescriptorPrefix = "ID_FixedBkGnd_Image";
            m_strImageDescriptors[0] = "";
            m_strDefaultRelImagePath = "/sys/";
            m_bExportUsed = true;
            m_bExportDisplayRect = true;
            m_bExportIdxs = true;
            m_bExportImages = true;
            m_Color = Color.Black;
        }

        /// <summary>
        /// The color is stored as ToArgb, a signed int that keeps alpha; for example, Color.Black
        /// is -16777216. The collection exists only for the duration of base.Save and is set to
        /// null afterwards.
        /// </summary>
        public override void Save(ref TextWriter f, string strPath = "", bool bForceBmpExt = false, bool bForcePngExt = false, bool bRemoveDuplicateNames = false)
        {
            m_AdditionalEsportableInfo = new Collection();
            m_AdditionalEsportableInfo.Add(String.Format("FixedBkGnd_Color={0}", m_Color.ToArgb()), null);
            m_AdditionalEsportableInfo.Add(String.Format("FixedBkGnd_LinkToFloor={0}", LinkToFloor), null);
            m_AdditionalEsportableInfo.Add(String.Format("FixedBkGnd_SlideShowInterval={0}", SlideShowTime), null);

            base.Save(ref f, strPath, bForceBmpExt, bForcePngExt, bRemoveDuplicateNames);

            m_AdditionalEsportableInfo.Clear();
            m_AdditionalEsportableInfo = null;
        }

        /// <summary>
        /// The three key names are placed in the collection before base.Load. Afterwards entries 1
        /// to 3 are parsed in the order they were added, since Microsoft.VisualBasic.Collection is
        /// 1-based. Any entry that is not valid number or bool text falls back to Black, true and
        /// 3.
        /// </summary>
        public override void Load(StringBuilder fileContent, string strPath = "")
        {
            m_AdditionalEsportableInfo = new Collection();
            m_AdditionalEsportableInfo.Add("FixedBkGnd_Color");
            m_AdditionalEsportableInfo.Add("FixedBkGnd_LinkToFloor");
            m_AdditionalEsportableInfo.Add("FixedBkGnd_SlideShowInterval");

            base.Load(fileContent, strPath);

            try
            {
                m_Color = Color.FromArgb(int.Parse(m_AdditionalEsportableInfo[1].ToString()));
            }
            catch
            {
                m_Color = Color.Black;
            }

            try
            {
                LinkToFloor = bool.Parse(m_AdditionalEsportableInfo[2].ToString());
            }
            catch
            {
                LinkToFloor = true;
            }

            try
            {
                SlideShowTime = int.Parse(m_AdditionalEsportableInfo[3].ToString());
            }
            catch
            {
                SlideShowTime = 3;
            }

            m_AdditionalEsportableInfo.Clear();
            m_AdditionalEsportableInfo = null;
        }

        /// <summary>
        /// Follows the same steps as the StringBuilder overload, with the reader handed to the base
        /// class.
        /// </summary>
        public override void Load(ref TextReader f, string strPath = "")
        {
            m_AdditionalEsportableInfo = new Collection();
            m_AdditionalEsportableInfo.Add("FixedBkGnd_Color");
            m_AdditionalEsportableInfo.Add("FixedBkGnd_LinkToFloor");
            m_AdditionalEsportableInfo.Add("FixedBkGnd_SlideShowInterval");

            base.Load(ref f, strPath);

            try
            {
                // As in the StringBuilder overload, the stored value is parsed from its text form.
                // The same applies to SlideShowTime.
                m_Color = Color.FromArgb(int.Parse(m_AdditionalEsportableInfo[1].ToString()));
            }
            catch
            {
                m_Color = Color.Black;
            }

            try
            {
                LinkToFloor = bool.Parse(m_AdditionalEsportableInfo[2].ToString());
            }
            catch
            {
                LinkToFloor = true;
            }

            try
            {
                SlideShowTime = int.Parse(m_AdditionalEsportableInfo[3].ToString());
            }
            catch
            {
                SlideShowTime = 3;
            }
            
            m_AdditionalEsportableInfo.Clear();
            m_AdditionalEsportableInfo = null;
        }

        /// <summary>
        /// Defaults are preset to AntiqueWhite, true and 0, so the arrays are filled for the
        /// orientation even when the base returns nothing. A key that is present but unparsable
        /// gets the same values. The base collection is cleared and the method returns null, so
        /// callers of this override never receive it.
        /// </summary>
        public override NameValueCollection LoadDefaultValues(StringBuilder defaultPrjContent, int forWichOrientation)
        {
            NameValueCollection val = base.LoadDefaultValues(defaultPrjContent, forWichOrientation);

            m_DefaultColor[forWichOrientation] = Color.AntiqueWhite;
            m_DefaultLinkToFloor[forWichOrientation] = true;
            m_DefaultSlideShowTime[forWichOrientation] = 0;

            if (val != null)
            {
                if (val["FixedBkGnd_Color"] != null)
                {
                    try
                    {
                        m_DefaultColor[forWichOrientation] = Color.FromArgb(int.Parse(val["FixedBkGnd_Color"].ToString()));
                    }
                    catch
                    {
                        m_DefaultColor[forWichOrientation] = Color.AntiqueWhite;
                    }
                }

                if (val["FixedBkGnd_LinkToFloor"] != null)
                {
                    try
                    {
                        m_DefaultLinkToFloor[forWichOrientation] = bool.Parse(val["FixedBkGnd_LinkToFloor"].ToString());
                    }
                    catch
                    {
                        m_DefaultLinkToFloor[forWichOrientation] = true;
                    }
                }

                if (val["FixedBkGnd_SlideShowInterval"] != null)
                {
                    try
                    {
                        m_DefaultSlideShowTime[forWichOrientation] = int.Parse(val["FixedBkGnd_SlideShowInterval"].ToString());
                    }
                    catch
                    {
                        m_DefaultSlideShowTime[forWichOrientation] = 0;
                    }
                }
                val.Clear();
            }

            return null;
        }

        /// <summary>
        /// Right and Bottom are written minus one because Rectangle.Right and Bottom lie one past
        /// the last pixel. For example, a rect at Left 0 with Width 800 is written as Right=799.
        /// </summary>
        public void WriteConfig(ref TextWriter f, string strRelativePath)
        {
            f.WriteLine("[RGB565.Background]");
            f.WriteLine(String.Format("Used={0}", Used));
            f.WriteLine(String.Format("DisplayRect.Left={0}", m_DisplayRect.Left));
            f.WriteLine(String.Format("DisplayRect.Top={0}", m_DisplayRect.Top));
            f.WriteLine(String.Format("DisplayRect.Right={0}", m_DisplayRect.Right - 1));
            f.WriteLine(String.Format("DisplayRect.Bottom={0}", m_DisplayRect.Bottom - 1));
            f.WriteLine(String.Format("MinIdx_UserBkGnd={0}", MinIdx));
            f.WriteLine(String.Format("MaxIdx_UserBkGnd={0}", MaxIdx));
            f.WriteLine(String.Format("BkGnd_Color={0}", ColorDesc16));
            // The link-to-floor flag and the slide-show interval are left out for "TFT28P".
            if (Properties.Settings.Default.Resolution != "TFT28P")
            {
                f.WriteLine(String.Format("BkGnd_LinkToFloor={0}", LinkToFloor));
                f.WriteLine(String.Format("BkGnd_SlideShowInterval={0}", SlideShowTime));
            }
            // i counts every slot, blank ones included, so key numbers match slot positions. With
            // slots "a", "" and "c", the lines are ID_BkGnd_Image0 and ID_BkGnd_Image2.
            int i = 0;
            string buff = "";
            foreach (string path in m_Images)
            {
                if (path.Trim() != "")
                {
                    // For "TFT43P" the name comes from get_ImageName(i, "bmp"), the same call
                    // ExportBitmapsFor43Inches uses to name the written files. Other resolutions
                    // use the name kept in m_ExportedImagesNames for the slot.
                    if (Properties.Settings.Default.Resolution == "TFT43P")
                    {
                        buff = get_ImageName(i, "bmp");
                    }
                    else
                    {
                        buff = m_ExportedImagesNames[i];
                    }
                    // Both the relative path and the name get backslashes; for example, "a/b/" and
                    // "c.bmp" give a\b\c.bmp.
                    f.WriteLine(String.Format("ID_BkGnd_Image{0}={1}{2}", i, strRelativePath.Replace('/', '\\'), buff.Replace('/', '\\')));
                }
                i++;
            }
            f.WriteLine();
        }

        /// <summary>
        /// Opens the dialog on the current color and applies the pick only on OK. It returns true
        /// for OK even if the same color is chosen.
        /// </summary>
        public bool SelectColor(ColorDialog dlgBox)
        {
            dlgBox.FullOpen = true;
            dlgBox.SolidColorOnly = true;
            dlgBox.Color = m_Color;
            if (dlgBox.ShowDialog() == DialogResult.OK)
            {
                setColor(dlgBox.Color);
                return true;
            }
            return false;
        }
   }
}
