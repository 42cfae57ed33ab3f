/*
 * Builds image rectangles for the display editor and writes their layout into a text config.
 * ImageDisplayRect2 adds three things to the base image rect: a png image name when the resolution
 * setting is "TFT70P", a count of non-blank images, and rectangle lines whose placement depends on
 * resolution and anchoring. GenericImage sets up a single-image rect with its own section header
 * and descriptor, and can write a full config section. For custom images (index above -1) it also
 * carries a FriendlyName through the base Load and Save. It does this through
 * m_AdditionalEsportableInfo, which it builds before each base call and clears and nulls
 * afterwards.
 */
using System;
using System.Text;
using System.Drawing;
using System.IO;

using Microsoft.VisualBasic;

using LordaLia.Drawing.DisplayRects;


namespace TFTDisplayEditor_7_inches.DisplayRects.Image
{
    public class ImageDisplayRect2 : LordaLia.Drawing.DisplayRects.ImageDisplayRect
    {        
        /// <summary>
        /// Under "TFT70P" the caller's ForcedExtension is ignored and "png" is always passed to the
        /// base; other resolutions pass it through unchanged.
        /// </summary>
        public override string get_ImageName(int Index = 0, string ForcedExtension = "bmp")
        {
            if (Properties.Settings.Default.Resolution == "TFT70P")
                return base.get_ImageName(Index, "png");
            else
                return base.get_ImageName(Index, ForcedExtension);
        }

        public string FriendlyName { get; set; }        

        /// <summary>
        /// Counts entries of m_Images whose trimmed text is not empty, so {"a.bmp", " ", ""} gives
        /// 1.
        /// </summary>
        public int ValidImagesCount
        {
            get
            {
                int c = 0;

                foreach (string strImage in m_Images)
                {
                    if (strImage.Trim() != "")
                        c += 1;
                }

                return c;
            }
        }

        protected string m_fileSectionPrefix = "";
                        

        /// <summary>
        /// The default-used flag goes to Used and also to the orientation slot of m_bUsedAsDefault:
        /// index 1 when the display is vertical, 0 otherwise.
        /// </summary>
        public ImageDisplayRect2(bool testForIntersect, bool usedAsDefault, string parentScreenName, bool testForProximity)
            : base(testForIntersect, parentScreenName, testForProximity)
        {
            Used = usedAsDefault;
            m_bUsedAsDefault[Global.IsDisplayVertical ? 1 : 0] = usedAsDefault;
        }        

        /// <summary>
        /// Right and Bottom are inclusive and come from the resampled size, not the designed size:
        /// Left 10 with resampled width 100 gives Right 109. Resolutions other than TFT28P, TFT43P
        /// and TFT70P write no rect lines.
        /// </summary>
        protected void WriteConfigRect(TextWriter f)
        {
            if (Properties.Settings.Default.Resolution == "TFT28P" ||
                Properties.Settings.Default.Resolution == "TFT43P")
            {
                f.WriteLine(string.Format("DisplayRect.Left={0}", m_DisplayRect.Left));
                f.WriteLine(string.Format("DisplayRect.Top={0}", m_DisplayRect.Top));
                f.WriteLine(string.Format("DisplayRect.Right={0}", m_DisplayRect.Left + m_ResampledWidth - 1));
                f.WriteLine(string.Format("DisplayRect.Bottom={0}", m_DisplayRect.Top + m_ResampledHeight - 1));
            }
            else if (Properties.Settings.Default.Resolution == "TFT70P")
            {
                int left;
                // Centred test: the rect counts as centred when its left and right margins on the
                // target-width screen differ by at most one pixel, e.g. at width 800, Left=300,
                // Width=200 gives 800-600-200=0.
                if (Math.Abs(Global.TargetDisplayResolution.Width - 2*m_DisplayRect.Left - m_DisplayRect.Width) <= 1)
                {//Check if the rect should be drawn on center

                    // The centred left edge is half the leftover width, truncated by the int cast:
                    // width 800 and resampled width 201 give 0.5*599 = 299.5, so 299.
                    left = (int)(0.5 * (Global.TargetDisplayResolution.Width - m_ResampledWidth));

                    f.WriteLine(string.Format("DisplayRect.Left={0}", left));
                    f.WriteLine(string.Format("DisplayRect.Top={0}", m_DisplayRect.Top));
                    f.WriteLine(string.Format("DisplayRect.Right={0}", left + m_ResampledWidth - 1));
                    f.WriteLine(string.Format("DisplayRect.Bottom={0}", m_DisplayRect.Top + m_ResampledHeight - 1));
                }
                else if (m_DisplayRect.Left <= Global.TargetDisplayResolution.Width / 2)
                {//Check if the rect is ancored to the left

                    // Left-anchored rects keep their designed Left and Top and grow or shrink
                    // toward the right and bottom.
                    f.WriteLine(string.Format("DisplayRect.Left={0}", m_DisplayRect.Left));
                    f.WriteLine(string.Format("DisplayRect.Top={0}", m_DisplayRect.Top));
                    f.WriteLine(string.Format("DisplayRect.Right={0}", m_DisplayRect.Left + m_ResampledWidth - 1));
                    f.WriteLine(string.Format("DisplayRect.Bottom={0}", m_DisplayRect.Top + m_ResampledHeight - 1));
                }
                else
                {//Else it's ancored to right and the locations should be adjusted accordingly 

                    // Right-anchored rects keep the designed inclusive right and bottom edges and
                    // move Left and Top instead: Left 600 and Width 150 give right 749, so
                    // resampled width 120 gives Left 630.
                    int right = m_DisplayRect.Left + m_DisplayRect.Width - 1;
                    int bottom = m_DisplayRect.Top + m_DisplayRect.Height - 1;

                    f.WriteLine(string.Format("DisplayRect.Left={0}", right - m_ResampledWidth + 1));
                    f.WriteLine(string.Format("DisplayRect.Top={0}", bottom - m_ResampledHeight + 1));
                    f.WriteLine(string.Format("DisplayRect.Right={0}", right));
                    f.WriteLine(string.Format("DisplayRect.Bottom={0}", bottom));
                }
            }
            
        }

        /// <summary>
        /// The copy has no parent screen name and both intersect and proximity tests off. Its
        /// used-as-default value is read from the current orientation slot. Used is assigned after
        /// construction, so it overrides that default. Each image entry is copied through set_Image
        /// by index.
        /// </summary>
        public override DisplayRect DeepCopy()
        {            
            ImageDisplayRect2 ret = new ImageDisplayRect2(false, get_UsedAsDefault(Global.IsDisplayVertical? 1 : 0), null, false);
            ret.DisplayRect = new Rectangle(this.m_DisplayRect.Left, this.m_DisplayRect.Top, this.m_DisplayRect.Width, this.m_DisplayRect.Height);            
            ret.Used = Used;

            if (m_Images != null)
            {
                for (short i = 0; i < m_Images.Length; i++)
                    ret.set_Image(i, m_Images[i]);
            }

            return ret;
        }

    }

    //--------------------------------------------------------------    
    public class GenericImage : ImageDisplayRect2
    {
        public int Index
        {
            get { return m_Index; }
        }
        /// <summary>
        /// -1 marks a non-custom image; only values above -1 enable FriendlyName handling in Load
        /// and Save.
        /// </summary>
        protected int m_Index = -1;        

        /// <summary>
        /// Only descriptor slot 0 is set. The min/max index descriptors and the descriptor prefix
        /// are emptied. Export flags turn on Used, rect and images but not indexes.
        /// </summary>
        public GenericImage(DisplayItem itemName, IDX associatedRowIndex, bool testForIntersect, string sectionPrefix, string fileSectionHeader, string imageDescriptor, int customImageIndex, bool usedAsDefault, string parentScreenName)
            : base(testForIntersect, usedAsDefault, parentScreenName, true)
        {
            m_Index = customImageIndex;

            m_ItemName = itemName;
            m_AssociatedRowIndex = (int)associatedRowIndex;
            
            m_fileSectionPrefix = sectionPrefix;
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

        
        public override void Load(StringBuilder fileContent, string strPath = "")
        {
            // For custom images, one entry is added before base.Load runs. After the load its
            // first element is read back as FriendlyName; Microsoft.VisualBasic.Collection
            // indexing starts at 1.
            m_AdditionalEsportableInfo = new Collection();

            if (m_Index > -1)
                m_AdditionalEsportableInfo.Add("FriendlyName", null, null, null);


            base.Load(fileContent, strPath);

                                    
            if (m_Index > -1)
            {
                try
                {
                    FriendlyName = m_AdditionalEsportableInfo[1].ToString();
                }
                catch
                {
                    // If reading the entry throws, the name falls back to the localized
                    // CUSTOM_IMAGE text plus the index, e.g. "<text> 3".
                    FriendlyName = string.Format("{0} {1}", Global.Strings("CUSTOM_IMAGE"), m_Index);
                }
            }

            // Clearing and nulling the collection lets the next Save rebuild it from the current
            // FriendlyName.
            m_AdditionalEsportableInfo.Clear();
            m_AdditionalEsportableInfo = null;

        }
       
        public override void Save(ref System.IO.TextWriter f, string strPath = "", bool bForceBmpExt = false, bool bForcePngExt = false, bool bRemoveDuplicateNames= false)
        {
            // The collection is only built when null. For custom images it holds one
            // "FriendlyName=<value>" line for the base Save.
            if (m_AdditionalEsportableInfo == null)
            {
                m_AdditionalEsportableInfo = new Collection();

                if (m_Index > -1)
                {
                    m_AdditionalEsportableInfo.Add(string.Format("FriendlyName={0}", FriendlyName), null, null, null);
                }

            }



            base.Save(ref f, strPath, bForceBmpExt, bForcePngExt, bRemoveDuplicateNames);


            if (m_AdditionalEsportableInfo != null)
            {                
                m_AdditionalEsportableInfo.Clear();
            }

            // The collection is nulled even when it was already null, so a later Load or Save
            // always starts fresh.
            m_AdditionalEsportableInfo = null;
        }
        

        /// <summary>
        /// Writes, in order: the section header, Used, the rect lines, then the transparent color
        /// and bpp of image 0. Next comes the image line, and a blank line ends the section.
        /// </summary>
        public virtual void WriteConfig(ref System.IO.TextWriter f, string strRelativePath)
        {
            f.WriteLine(m_strFileSection);
            f.WriteLine(string.Format("Used={0}", Used));
            
            WriteConfigRect(f);

            f.WriteLine(string.Format("TransparentColor={0}", get_TransparentColor(0)));
            f.WriteLine(string.Format("BitmapsBpp={0}", get_ExportedBmpBpp(0)));

            if (m_ExportedImagesNames[0] != "")
            {
                // Forward slashes in both parts become backslashes: "img/" and "sys/a.bmp" give
                // "img\sys\a.bmp".
                f.WriteLine(string.Format("{0}={1}{2}", m_strImageDescriptors[0], strRelativePath.Replace('/', '\\'), m_ExportedImagesNames[0].Replace('/', '\\')));
            }
            else
            {
                // "?" is written as the path when image 0 has no exported name.
                f.WriteLine(string.Format("{0}={1}", m_strImageDescriptors[0], "?"));
            }

            f.WriteLine();
        }

       
    }
}
