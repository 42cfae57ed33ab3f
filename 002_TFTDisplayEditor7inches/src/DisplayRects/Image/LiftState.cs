/*
 * Represents one lift-state image slot on a screen and reads and writes it in the project and
 * target configuration files, with the layout chosen by the Settings resolution. TFT70P gives each
 * state its own "[RGB565.{prefix}LiftState{n}]" section carrying animation type, speed, friendly
 * name and hidden flag, while other resolutions share one "[RGB565.{prefix}LiftState]" section.
 * TFT43P additionally uses a fixed table of 11 image descriptors. Load sets the frame count and
 * visibility on the wrapping TargetDisplayParameter before applying the section. Save and Load
 * keep m_AdditionalEsportableInfo only during the call. LoadDefaultValues stores per-orientation
 * defaults, and WriteConfig emits the target key list.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.IO;
using System.Linq;
using System.Text;
using System.Drawing;
using System.Drawing.Imaging;

using LordaLia.Drawing.DisplayRects;
using LordaLia.Drawing.DisplayRects.Utilities;

using TFTDisplayEditor_7_inches.Properties;

namespace TFTDisplayEditor_7_inches.DisplayRects.Image
{
    public class LiftState : AnimatedImageDisplayRect
    {
        /// <summary>
        /// State number; part of all per-state key names and, on TFT70P, of the section name; it
        /// also indexes DEFAULT_LIFT_STATE_FRIENDLY_KEYS for the fallback name.
        /// </summary>
        private int m_Index;
        public int Index { get { return m_Index; } }

        /// <summary>
        /// Filled only under TFT43P with a copy of the fixed 11 descriptors, which
        /// BuildImageDescriptor returns in legacy mode; on other resolutions the entries stay null.
        /// </summary>
        private string[] m_TFT43LegacyDescriptors = new string[11];

        public LiftState(DisplayItem itemName, string sectionPrefix, IDX associatedRowIndex, bool testForIntersect, int stateIndex, bool usedAsDefault, string parentScreenName)
            : base(testForIntersect, usedAsDefault, parentScreenName)
		{
            m_Index = stateIndex;
            m_ItemName = itemName;
            m_AssociatedRowIndex = (int)associatedRowIndex;
            m_fileSectionPrefix = sectionPrefix;
            // Only TFT43P drops the state index here, whereas Load and WriteConfig choose the
            // indexed form only for TFT70P.
            if (Settings.Default.Resolution == "TFT43P") m_strFileSection = string.Format("[RGB565.{0}LiftState]", sectionPrefix);
            else m_strFileSection = string.Format("[RGB565.{0}LiftState{1}]", sectionPrefix, stateIndex);
            m_strMinIdxDescriptor = string.Format("MinIdx_{0}LiftState{1}", sectionPrefix, stateIndex);
            m_strMaxIdxDescriptor = string.Format("MaxIdx_{0}LiftState{1}", sectionPrefix, stateIndex);
            m_strImageDescriptorPrefix = "";
            if (Settings.Default.Resolution == "TFT43P")
			{
                // The fixed table replaces the single descriptor; the resize to 11 must come
                // before the assignments, and the copy keeps a separate array for legacy lookups.
                Array.Resize(ref m_strImageDescriptors, 11);
                m_strImageDescriptors[0] = "ID_LiftState0_Image0";
                m_strImageDescriptors[1] = "ID_LiftState0_Image1";
                m_strImageDescriptors[2] = "ID_LiftState1_Image0";
                m_strImageDescriptors[3] = "ID_LiftState1_Image1";
                m_strImageDescriptors[4] = "ID_LiftState2_Image0";
                m_strImageDescriptors[5] = "ID_LiftState2_Image1";
                m_strImageDescriptors[6] = "ID_LiftState3_Image0";
                m_strImageDescriptors[7] = "ID_LiftState3_Image1";
                m_strImageDescriptors[8] = "ID_LiftState4_Image0";
                m_strImageDescriptors[9] = "ID_LiftState4_Image1";
                m_strImageDescriptors[10] = "ID_LiftState5_Image0";
                m_strImageDescriptors.CopyTo(m_TFT43LegacyDescriptors, 0);
			}
            else m_strImageDescriptors[0] = string.Format("ID_{0}LiftState{1}_Image0", sectionPrefix, stateIndex);
            m_strDefaultRelImagePath = "/sys/";
            m_bExportUsed = true;
            m_bExportDisplayRect = true;
            m_bExportIdxs = true;
            m_bExportImages = true;
        }

        public override DisplayRect DeepCopy()
        {
            // UsedAsDefault is read at orientation index 1 when the display is vertical and 0
            // otherwise; the copy has intersection testing off and no parent screen name.
            LiftState retVal = new LiftState(this.ItemName, m_fileSectionPrefix, (IDX)AssociatedRowIndex, false, m_Index, base.get_UsedAsDefault(Global.IsDisplayVertical ? 1 : 0), null);
            retVal.DisplayRect = new Rectangle(m_DisplayRect.Left, m_DisplayRect.Top, m_DisplayRect.Width, m_DisplayRect.Height);
            retVal.Used = this.Used;
            // Frame counts are set before the images are assigned; each entry of m_Images is
            // passed to set_Image at the same index, and a null image array leaves the copy
            // without images.
            retVal.SetFramesCount(this.NumFramesUp, this.NumFramesDown, this.NumStaticImages);
            if (null != m_Images)
            {
                for (short idx = 0; idx < m_Images.Length; idx++)
                {
                    retVal.set_Image(idx, this.m_Images[idx]);
                }
            }
            return retVal;
        }

        public override string BuildImageDescriptor(int index)
        {
            // Legacy mode applies only on TFT43P and returns a fixed table entry, so the index
            // must be 0 to 10; otherwise prefix "P", state 1, frame 2 gives
            // "ID_PLiftState1_Image2".
            if (Settings.Default.Resolution == "TFT43P" && Settings.Default.TFT43LegacyMode) return m_TFT43LegacyDescriptors[index];
            else return string.Format("ID_{0}LiftState{1}_Image{2}", m_fileSectionPrefix, m_Index, index);
        }


        public void SaveEmptyBitmap16bit(string outPath, bool rotated90)
        {
            int width = this.DisplayRect.Width;
            int height = this.DisplayRect.Height;
            // Rotation swaps the dimensions, e.g. a 100x40 rectangle gives a 40x100 bitmap.
            if (rotated90) 
			{
                width = this.DisplayRect.Height;
                height = this.DisplayRect.Width;
            }
            System.Drawing.Bitmap anImage = new Bitmap(width, height, System.Drawing.Imaging.PixelFormat.Format16bppRgb565);
            anImage.SetResolution(96, 96);
            Graphics g = Graphics.FromImage(anImage);
            // Fills the whole 16-bit RGB565 bitmap, set to 96 dpi, with opaque magenta before
            // saving.
            g.Clear(System.Drawing.Color.FromArgb(255, 255, 0, 255));
            ImageDisplayRect.Save16BitsBitmap(anImage, outPath);
        }

        public void SaveEmptyBitmap32bit(string outPath, bool rotated90)
        {
            int width = this.DisplayRect.Width;
            int height = this.DisplayRect.Height;
            if (rotated90) 
			{
                width = this.DisplayRect.Height;
                height = this.DisplayRect.Width;
            }
            System.Drawing.Bitmap anImage = new Bitmap(width, height, System.Drawing.Imaging.PixelFormat.Format32bppArgb);
            anImage.SetResolution(96, 96);
            Graphics g = Graphics.FromImage(anImage);
            // Fills with fully transparent black, unlike the opaque fill of the 16-bit variant.
            g.Clear(System.Drawing.Color.FromArgb(0, 0, 0, 0));
            Save32BitsBitmap(anImage, outPath);
        }

        public override void Load(StringBuilder fileContent, string strPath = "")
        {
            bool bUsedFound = true;
            NameValueCollection descriptors = null;

            // Only TFT70P reads a per-state section; other resolutions read the shared prefixed
            // "[RGB565.{prefix}LiftState]" section without the state index.
            if (Settings.Default.Resolution == "TFT70P") descriptors = Utilities.ReadProjectFileSection(fileContent, string.Format("[RGB565.{0}LiftState{1}]", m_fileSectionPrefix, m_Index));
            else descriptors = Utilities.ReadProjectFileSection(fileContent, string.Format("[RGB565.{0}LiftState]", m_fileSectionPrefix));

            // Records whether the section exists; on TFT70P a missing section marks the state
            // unused and gives it default animation settings.
            if (descriptors == null) bUsedFound = false;


            if (null != descriptors && null != WrappingDisplayParameter)
            {
                TargetDisplayParameter tmpPar = WrappingDisplayParameter as TargetDisplayParameter;

                try
                {
                    string thisIdxName = string.Format("MaxIdx_{0}LiftState{1}", m_fileSectionPrefix, m_Index);
                    // If MaxIdx is present, NumFramesUp becomes MaxIdx + 1. If it is absent,
                    // TFT70P forces the frame count to "11", and m_bExportIdxs is cleared on every
                    // resolution. Any exception is swallowed.
                    if (descriptors[thisIdxName] != null)
                    {
                        (tmpPar.Details.First(p => p.PropertyName == TargetDisplayParameter.PropertyNames.NumFramesUp)).Value = (int.Parse(descriptors[thisIdxName]) + 1).ToString();
                    }
                    else
                    {
                        if (Settings.Default.Resolution == "TFT70P") (tmpPar.Details.First(p => p.PropertyName == TargetDisplayParameter.PropertyNames.NumFramesUp)).Value = "11";
                        this.m_bExportIdxs = false;
                    }
                }
                catch { }

                try
                {
                    // Hidden is applied only when the key is present; a malformed value makes
                    // bool.Parse throw, and the catch calls SynchIsShown(true) instead.
                    if (descriptors["Hidden"] != null)
                        tmpPar.IsHidden = bool.Parse(descriptors["Hidden"]);
                }
                catch
                {
                    tmpPar.SynchIsShown(true);
                }
            }

			if (Settings.Default.Resolution == "TFT70P")
			{
				if (bUsedFound)
				{
					// Seeded with the key names before ApplyLoadedParams; afterwards items 1 to 3
					// of the 1-based collection are parsed, falling back to Frames, 200 and this
					// Index's localized default name.
					m_AdditionalEsportableInfo = new Microsoft.VisualBasic.Collection();
					m_AdditionalEsportableInfo.Add("AnimationType");
					m_AdditionalEsportableInfo.Add("AnimationVel");
					m_AdditionalEsportableInfo.Add("FriendlyName");
				
					if (null != descriptors) 
					{
						ApplyLoadedParams(descriptors, strPath);
						// Cleared once applied; descriptors is not used again in this method.
						descriptors.Clear();
					}
					else base.Load(fileContent, strPath);

                    try
                    {
                        this.AnimationType = (AnimationTypes)Enum.Parse(typeof(AnimationTypes), m_AdditionalEsportableInfo[1].ToString());
                    }
                    catch
                    {
                        this.AnimationType = AnimationTypes.Frames;
                    }
                    try
                    {
                        this.AnimationSpeed = int.Parse(m_AdditionalEsportableInfo[2].ToString());
                    }
                    catch
                    {
                        this.AnimationSpeed = 200;
                    }

                    try
                    {
                        this.FriendlyName = m_AdditionalEsportableInfo[3].ToString();
                    }
                    catch
                    {
                        // The fallback name is looked up by Index, so Index must lie within
                        // DEFAULT_LIFT_STATE_FRIENDLY_KEYS.
                        this.FriendlyName = Global.Strings(Global.DEFAULT_LIFT_STATE_FRIENDLY_KEYS[this.Index]);
                    }

					m_AdditionalEsportableInfo.Clear();
					m_AdditionalEsportableInfo = null;
				}
				else
				{
					// With no section on TFT70P, the state gets default animation settings and its
					// default name, and is marked unused.
					this.AnimationType = AnimationTypes.Frames;
					this.AnimationSpeed = 200;
					this.FriendlyName = Global.Strings(Global.DEFAULT_LIFT_STATE_FRIENDLY_KEYS[this.Index]);
					this.Used = false;
				}
			}
			else if (null != descriptors)
			{
				// Non-TFT70P resolutions apply the shared section without animation extras, or
				// defer to base.Load when it is missing.
				ApplyLoadedParams(descriptors, strPath);
				descriptors.Clear();
			}
			else base.Load(fileContent, strPath);
			
		}

        public override void Save(ref TextWriter f, string strPath = "", bool bForceBmpExt = false, bool bForcePngExt = false, bool bRemoveDuplicateNames = false)
        {
            m_AdditionalEsportableInfo = new Microsoft.VisualBasic.Collection();
            // Only TFT70P adds the extra keys; other resolutions pass an empty collection to
            // base.Save. Hidden is read through a cast of m_WrappingDisplayParameter to
            // TargetDisplayParameter.
            if (Settings.Default.Resolution == "TFT70P")
            {
                m_AdditionalEsportableInfo.Add(string.Format("AnimationType={0}", AnimationType), null, null, null);
                m_AdditionalEsportableInfo.Add(string.Format("AnimationVel={0}", AnimationSpeed), null, null, null);
                m_AdditionalEsportableInfo.Add(string.Format("FriendlyName={0}", FriendlyName), null, null, null);
                m_AdditionalEsportableInfo.Add(string.Format("Hidden={0}", (m_WrappingDisplayParameter as TargetDisplayParameter).BaseParameter.IsHidden), null, null, null);
            }
            base.Save(ref f, strPath, bForceBmpExt, bForcePngExt, bRemoveDuplicateNames);
            m_AdditionalEsportableInfo.Clear();
            m_AdditionalEsportableInfo = null;
        }

        public override NameValueCollection LoadDefaultValues(StringBuilder defaultPrjContent, int forWichOrientation)
        {
            // The base section is read first; its values then override the per-resolution defaults
            // below for the given orientation.
            NameValueCollection section = base.LoadDefaultValues(defaultPrjContent, forWichOrientation);

            int[] numFrames = null;
            int defAnimationSpeed = 0;
            AnimationTypes defAnimationType = AnimationTypes.None;

            // Per-resolution defaults are {up, down, static} frame counts, speed and type; e.g.
            // TFT28P gives 8 up frames at 1200 with type None, and TFT43P gives 11 up frames at
            // 200.
            switch (Settings.Default.Resolution)
            {
                case "TFT70P":
                    numFrames = new int[3] { 1, 0, 0 };
                    defAnimationSpeed = 200;
                    defAnimationType = AnimationTypes.Frames;
                    break;
                case "TFT28P":
                    numFrames = new int[3] { 8, 0, 0 };
                    defAnimationSpeed = 1200;
                    defAnimationType = AnimationTypes.None;
                    break;
                case "TFT43P":
                    numFrames = new int[3] { 11, 0, 0 };
                    defAnimationSpeed = 200;
                    defAnimationType = AnimationTypes.None;
                    break;
                default:
                    numFrames = new int[3] { 1, 0, 0 };
                    defAnimationSpeed = 200;
                    defAnimationType = AnimationTypes.Frames;
                    break;
            }

            m_DefaultNumFramesUp[forWichOrientation] = numFrames[0];
            m_DefaultNumFramesDown[forWichOrientation] = numFrames[1];
            m_DefaultNumStaticImages[forWichOrientation] = numFrames[2];
            m_DefaultAnimationSpeed[forWichOrientation] = defAnimationSpeed;
            m_DefaultAnimationType[forWichOrientation] = defAnimationType;

            if (null != section)
            {
                // Each key that is present overrides its default; a value that fails to parse
                // restores the default from the table above.
                if (null != section["NumFramesUp"]) try { m_DefaultNumFramesUp[forWichOrientation] = int.Parse(section["NumFramesUp"]); }
                    catch { m_DefaultNumFramesUp[forWichOrientation] = numFrames[0]; }
                if (null != section["NumFramesDown"]) try { m_DefaultNumFramesDown[forWichOrientation] = int.Parse(section["NumFramesDown"]); }
                    catch { m_DefaultNumFramesDown[forWichOrientation] = numFrames[1]; }
                if (null != section["NumStaticImages"]) try { m_DefaultNumStaticImages[forWichOrientation] = int.Parse(section["NumStaticImages"]); }
                    catch { m_DefaultNumStaticImages[forWichOrientation] = numFrames[2]; }

                // AnimationMode takes precedence, and AnimationType is read only when
                // AnimationMode is absent.
                if (null != section["AnimationMode"]) try { m_DefaultAnimationType[forWichOrientation] = (AnimatedImageDisplayRect.AnimationTypes)System.Enum.Parse(typeof(AnimatedImageDisplayRect.AnimationTypes), section["AnimationMode"]); }
                    catch { m_DefaultAnimationType[forWichOrientation] = defAnimationType; }
                else if (null != section["AnimationType"]) try { m_DefaultAnimationType[forWichOrientation] = (AnimatedImageDisplayRect.AnimationTypes)System.Enum.Parse(typeof(AnimatedImageDisplayRect.AnimationTypes), section["AnimationType"]); }
                    catch { m_DefaultAnimationType[forWichOrientation] = defAnimationType; }
                if (null != section["AnimationVel"]) try { m_DefaultAnimationSpeed[forWichOrientation] = int.Parse(section["AnimationVel"]); }
                    catch { m_DefaultAnimationSpeed[forWichOrientation] = defAnimationSpeed; }
                section.Clear();
            }

            // Returns null after clearing the section; the results live only in the m_Default*
            // arrays for this orientation.
            return null;
        }

        public void WriteConfig(ref TextWriter f, string strRelativePath)
        {
            // The header matches the form Load reads: indexed on TFT70P, shared otherwise.
            if (Settings.Default.Resolution == "TFT70P") f.WriteLine(string.Format("[RGB565.{0}LiftState{1}]", m_fileSectionPrefix, m_Index));
            else f.WriteLine(string.Format("[RGB565.{0}LiftState]", m_fileSectionPrefix));
            f.WriteLine(string.Format("Used={0}", Used));

            WriteConfigRect(f);

            // Animation type, speed and index-range keys are written only for TFT70P.
            if (Settings.Default.Resolution == "TFT70P")
            {
                f.WriteLine(string.Format("ID_{0}LiftState{1}_AnimationType={2}", m_fileSectionPrefix, m_Index, m_AnimationType));
                f.WriteLine(string.Format("ID_{0}LiftState{1}_Vel={2}", m_fileSectionPrefix, m_Index, m_AnimationSpeed));
                f.WriteLine(string.Format("MinIdx_{0}LiftState{1}={2}", m_fileSectionPrefix, m_Index, MinIdx));
                f.WriteLine(string.Format("MaxIdx_{0}LiftState{1}={2}", m_fileSectionPrefix, m_Index, MaxIdx));
            }

            // Colors and depths for frames 0 through MaxIdx are joined with ';', e.g. MaxIdx=1
            // gives two values.
            string colorStr = string.Format("{0}", base.get_TransparentColor(0));
            string bppStr = string.Format("{0}", base.get_ExportedBmpBpp(0));
            for (int i = 1; i <= MaxIdx; i++)
            {
                colorStr += string.Format(";{0}", base.get_TransparentColor(i));
                bppStr += string.Format(";{0}", base.get_ExportedBmpBpp(i));
            }
            f.WriteLine(string.Format("TransparentColor={0}", colorStr));
            f.WriteLine(string.Format("BitmapsBpp={0}", bppStr));

            // One line per up-frame; a missing exported name is written as "?", and slashes become
            // backslashes.
            for (int i = 0; i < m_NumFramesUp; i++)
            {
                if (Settings.Default.Resolution == "TFT70P")
                {
                    if (m_ExportedImagesNames[i] != "") f.WriteLine(string.Format("ID_{0}LiftState{1}_Image{2}={3}{4}", m_fileSectionPrefix, m_Index, i, strRelativePath.Replace('/', '\\'), m_ExportedImagesNames[i].Replace('/', '\\')));
                    else f.WriteLine(string.Format("ID_{0}LiftState{1}_Image{2}=?", m_fileSectionPrefix, m_Index, i));
                }
                else
                {
                    // Outside TFT70P the frame number i is written as the state number with image
                    // 0, so frame 3 becomes "ID_PLiftState3_Image0" regardless of m_Index.
                    if (m_ExportedImagesNames[i] != "") f.WriteLine(string.Format("ID_{0}LiftState{1}_Image0={2}{3}", m_fileSectionPrefix, i, strRelativePath.Replace('/', '\\'), m_ExportedImagesNames[i].Replace('/', '\\')));
                    else f.WriteLine(string.Format("ID_{0}LiftState{1}_Image0=?", m_fileSectionPrefix, i));
                }
            }
            f.WriteLine();
        }
    }
}
