/*
 * Describes an animated direction-arrow image region whose images fall into up frames, down frames
 * and static images, all named with keys built from one section prefix. The constructor derives
 * the project section name and the descriptor keys from that prefix, and BuildImageDescriptor maps
 * a flat image index onto those keys. Load and Save wrap the base class calls, filling
 * m_AdditionalEsportableInfo just before and discarding it just after. LoadDefaultValues fills
 * per-orientation defaults, first from the Resolution setting and then from the default project.
 * WriteConfig writes a separate prefixed section listing colours, bit depths and image paths.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;
using LordaLia.Drawing.DisplayRects;
using System.Collections.Specialized;
using Microsoft.VisualBasic;
using LordaLia.Drawing.DisplayRects.Utilities;

namespace TFTDisplayEditor_7_inches.DisplayRects.Image
{
    public class LiftDir : AnimatedImageDisplayRect
    {
        /// <summary>
        /// Builds every section and key name from sectionPrefix; for example a prefix of "X" gives
        /// the section "[RGB565.XLiftDir]" and the range keys "MinIdx_XLiftDirArrow" and
        /// "MaxIdx_XLiftDirArrow". The IDX argument is cast to int and stored as the associated row
        /// index.
        /// </summary>
        public LiftDir(LordaLia.Drawing.DisplayRects.DisplayItem itemName,
                        string sectionPrefix, IDX associatedRowIndex, bool testForIntersect,
                        bool usedAsDefault, string parentScreenName) :
            base(testForIntersect, usedAsDefault, parentScreenName)
        {
            m_ItemName = itemName;
            m_AssociatedRowIndex = (int)associatedRowIndex;
            m_fileSectionPrefix = sectionPrefix;
            m_strFileSection = string.Format("[RGB565.{0}LiftDir]", sectionPrefix);

            m_strMinIdxDescriptor = string.Format("MinIdx_{0}LiftDirArrow", sectionPrefix);
            m_strMaxIdxDescriptor = string.Format("MaxIdx_{0}LiftDirArrow", sectionPrefix);
            m_strImageDescriptorPrefix = "";
            // The fixed table holds eleven keys: four up frames at 0 to 3, four down frames at 4
            // to 7, then the up-down, up and down static images at 8 to 10. Array.Resize allocates
            // the array if it is null and keeps existing entries otherwise.
            Array.Resize(ref m_strImageDescriptors, 11);
            m_strImageDescriptors[0] = string.Format("ID_{0}LiftUpArrow_Image0", sectionPrefix);
            m_strImageDescriptors[1] = string.Format("ID_{0}LiftUpArrow_Image1", sectionPrefix);
            m_strImageDescriptors[2] = string.Format("ID_{0}LiftUpArrow_Image2", sectionPrefix);
            m_strImageDescriptors[3] = string.Format("ID_{0}LiftUpArrow_Image3", sectionPrefix);
            m_strImageDescriptors[4] = string.Format("ID_{0}LiftDownArrow_Image0", sectionPrefix);
            m_strImageDescriptors[5] = string.Format("ID_{0}LiftDownArrow_Image1", sectionPrefix);
            m_strImageDescriptors[6] = string.Format("ID_{0}LiftDownArrow_Image2", sectionPrefix);
            m_strImageDescriptors[7] = string.Format("ID_{0}LiftDownArrow_Image3", sectionPrefix);
            m_strImageDescriptors[8] = string.Format("ID_{0}LiftFixUpDownArrow_Image", sectionPrefix);
            m_strImageDescriptors[9] = string.Format("ID_{0}LiftFixUpArrow_Image", sectionPrefix);
            m_strImageDescriptors[10] = string.Format("ID_{0}LiftFixDownArrow_Image", sectionPrefix);

            m_strDefaultRelImagePath = "/sys/";
            m_bExportUsed = true;
            m_bExportDisplayRect = true;
            m_bExportIdxs = true;
            m_bExportImages = true;
        }

        /// <summary>
        /// Maps a flat image index onto the key layout of up frames first, then down frames, then
        /// the three static images. With NumFramesUp = 5 and NumFramesDown = 5, index 3 gives
        /// LiftUpArrow_Image3, index 7 gives LiftDownArrow_Image2 (7 - 5), index 10 the up-down
        /// static key, 11 the up static key, and 12 or anything higher falls into the final branch
        /// and gives the down static key.
        /// </summary>
        public override string BuildImageDescriptor(int index)
        {
            if (index < NumFramesUp)
                return string.Format("ID_{0}LiftUpArrow_Image{1}", m_fileSectionPrefix, index);
            else if (index < (NumFramesUp + NumFramesDown))
                return string.Format("ID_{0}LiftDownArrow_Image{1}", m_fileSectionPrefix, index - NumFramesUp);
            else if (index == (NumFramesUp + NumFramesDown))
                return string.Format("ID_{0}LiftFixUpDownArrow_Image", m_fileSectionPrefix);
            else if (index == (NumFramesUp + NumFramesDown + 1))
                return string.Format("ID_{0}LiftFixUpArrow_Image", m_fileSectionPrefix);
            else
                return string.Format("ID_{0}LiftFixDownArrow_Image", m_fileSectionPrefix);
        }

        public override void Load(StringBuilder fileContent, string strPath = "")
        {
            // This reads this instance's own section, including the section prefix, so each
            // prefixed instance takes its frame counts from its own section.
            NameValueCollection datos = Utilities.ReadProjectFileSection(fileContent, m_strFileSection);
            // The block runs only when the section was found and a wrapping parameter exists; the
            // as-cast yields null if that parameter is not a TargetDisplayParameter, and the
            // resulting exception is swallowed by the catches below.
            if (datos != null && (base.WrappingDisplayParameter) != null)
            {
                TargetDisplayParameter targetParams = base.WrappingDisplayParameter as TargetDisplayParameter;
                //Load default values of different display parameters
                try
                {
                    // First throws when no detail has this property name, and the empty catch
                    // ignores it so one missing detail does not stop the other two. A key absent
                    // from the section makes the NameValueCollection indexer return null, which is
                    // then assigned as the Value.
                    targetParams.Details.First(p => p.PropertyName == TargetDisplayParameter.PropertyNames.NumFramesUp).Value = datos["NumFramesUp"];
                }
                catch
                {}
                try
                {
                    targetParams.Details.First(p => p.PropertyName == TargetDisplayParameter.PropertyNames.NumFramesDown).Value = datos["NumFramesDown"];
                }
                catch
                { }
                try
                {
                    targetParams.Details.First(p => p.PropertyName == TargetDisplayParameter.PropertyNames.NumStaticImages).Value = datos["NumStaticImages"];
                }
                catch
                { }
            }

            //Add additional esportable fields
            m_AdditionalEsportableInfo = new Collection();
            // The animation key name depends on the Resolution setting, matching the key Save
            // writes for that resolution.
            if (Properties.Settings.Default.Resolution == "TFT43P")
                m_AdditionalEsportableInfo.Add("AnimationMode");
           else
                m_AdditionalEsportableInfo.Add("AnimationType");
            m_AdditionalEsportableInfo.Add("AnimationVel");

            // The list is built before this call and read again after it returns.
            base.Load(fileContent,strPath);

            try
            {
                // Microsoft.VisualBasic.Collection is 1-based, so index 1 is the first entry, the
                // animation key added above; any value Enum.Parse rejects, including a null entry
                // that makes ToString throw, leaves AnimationType at Frames.
                AnimationType = (AnimationTypes)Enum.Parse(typeof(AnimationTypes), m_AdditionalEsportableInfo[1].ToString());
            }
            catch
            {
                AnimationType = AnimationTypes.Frames;
            }
            //Delete additional esportable fields
            m_AdditionalEsportableInfo.Clear();
            // Within this class the list exists only for the duration of the base Load and Save
            // calls.
            m_AdditionalEsportableInfo = null;
        }

        /// <summary>
        /// Adds the animation mode or type, the speed and the three frame counts as key=value
        /// strings ahead of the base Save; these are the keys Load and LoadDefaultValues read back,
        /// and the animation key follows the same Resolution switch as Load.
        /// </summary>
        public override void Save(ref TextWriter f, string strPath = "", bool bForceBmpExt = false, bool bForcePngExt = false, bool bRemoveDuplicateNames = false)
        {
            //Add additional esportable fields
            m_AdditionalEsportableInfo = new Collection();
            if (Properties.Settings.Default.Resolution == "TFT43P") 
                m_AdditionalEsportableInfo.Add(string.Format("AnimationMode={0}", AnimationType));
            else
                m_AdditionalEsportableInfo.Add(string.Format("AnimationType={0}", AnimationType));
            m_AdditionalEsportableInfo.Add(string.Format("AnimationVel={0}", AnimationSpeed));
            m_AdditionalEsportableInfo.Add(string.Format("NumFramesUp={0}", NumFramesUp));
            m_AdditionalEsportableInfo.Add(string.Format("NumFramesDown={0}", NumFramesDown));
            m_AdditionalEsportableInfo.Add(string.Format("NumStaticImages={0}", NumStaticImages));

            base.Save(ref f, strPath, bForceBmpExt, bForcePngExt, bRemoveDuplicateNames);
            //Delete additional esportable fields
            m_AdditionalEsportableInfo.Clear();
            m_AdditionalEsportableInfo = null;
        }

        /// <summary>
        /// Resolves defaults for one orientation in two stages: first the values fixed for the
        /// current Resolution setting, then any values found in the collection returned by
        /// base.LoadDefaultValues. A project value that fails to parse reverts to the resolution
        /// value, so under "TFT28P" a NumFramesUp of "abc" makes int.Parse throw and the default
        /// stays 1. The collection is cleared and null is returned.
        /// </summary>
        public override NameValueCollection LoadDefaultValues(StringBuilder defaultPrjContent, int forWichOrientation)
        {
            NameValueCollection datos = base.LoadDefaultValues(defaultPrjContent, forWichOrientation);

            int[] numFrames = null;
            int animationSpeed = 0;
            AnimationTypes animationType = AnimationTypes.None;
            switch (Properties.Settings.Default.Resolution)
            {
                case "TFT70P":
                    numFrames = new int[] { 5, 5, 3 };
                    animationSpeed = 200;
                    animationType = AnimationTypes.Frames;
                    break;
                case "TFT28P":
                    numFrames = new int[] { 1, 1, 1 };
                    animationSpeed = 300;
                    animationType = AnimationTypes.Fluid;
                    break;
                case "TFT43P":
                    numFrames = new int[] { 5, 5, 3 };
                    animationSpeed = 500;
                    animationType = AnimationTypes.Frames;
                    break;
                // Unknown resolutions get the same values as "TFT70P".
                default:
                    numFrames = new int[] { 5, 5, 3 };
                    animationSpeed = 200;
                    animationType = AnimationTypes.Frames;
                    break;
            }

            //General default values for all types of boards
            m_DefaultNumFramesUp[forWichOrientation] = numFrames[0];
            m_DefaultNumFramesDown[forWichOrientation] = numFrames[1];
            m_DefaultNumStaticImages[forWichOrientation] = numFrames[2];
            m_DefaultAnimationSpeed[forWichOrientation] = animationSpeed;
            m_DefaultAnimationType[forWichOrientation] = animationType;

            //Now try to load default values from project file
            if (datos != null)
            {
                if (datos["NumFramesUp"] != null)
                {
                    try
                    {
                        m_DefaultNumFramesUp[forWichOrientation] = int.Parse(datos["NumFramesUp"]);
                    }
                    catch
                    {
                        m_DefaultNumFramesUp[forWichOrientation] = numFrames[0];
                    }
                }
                if (datos["NumFramesDown"] != null)
                {
                    try
                    {
                        m_DefaultNumFramesDown[forWichOrientation] = int.Parse(datos["NumFramesDown"]);
                    }
                    catch
                    {
                        m_DefaultNumFramesDown[forWichOrientation] = numFrames[1];
                    }
                }
                if (datos["NumStaticImages"] != null)
                {
                    try
                    {
                        m_DefaultNumStaticImages[forWichOrientation] = int.Parse(datos["NumStaticImages"]);
                    }
                    catch
                    {
                        m_DefaultNumStaticImages[forWichOrientation] = numFrames[2];
                    }
                }
                // AnimationMode takes precedence; AnimationType is consulted only when
                // AnimationMode is absent, so a section holding both uses the mode.
                if (datos["AnimationMode"] != null)
                {
                    try
                    {
                        m_DefaultAnimationType[forWichOrientation] = (AnimationTypes)Enum.Parse(typeof(AnimationTypes), datos["AnimationMode"]);
                    }
                    catch
                    {
                        m_DefaultAnimationType[forWichOrientation] = animationType;
                    }
                }
                else if (datos["AnimationType"] != null)
                {
                    try
                    {
                        m_DefaultAnimationType[forWichOrientation] = (AnimationTypes)Enum.Parse(typeof(AnimationTypes), datos["AnimationType"]);
                    }
                    catch
                    {
                        m_DefaultAnimationType[forWichOrientation] = animationType;
                    }                
                }
                if (datos["AnimationVel"] != null)
                {
                    try
                    {
                        m_DefaultAnimationSpeed[forWichOrientation] = int.Parse(datos["AnimationVel"]);
                    }
                    catch
                    {
                        m_DefaultAnimationSpeed[forWichOrientation] = animationSpeed;
                    }
                }
                datos.Clear();
            }

            return null;
        }

        /// <summary>
        /// Writes a standalone prefixed section in this order: header, Used flag, rectangle,
        /// animation type, speed only under "TFT70P", index range, per-image colour and bit-depth
        /// lists, then one line per image key. Unlike Save, the animation key here carries the
        /// section prefix and is read from the m_AnimationType field.
        /// </summary>
        public void WriteConfig(ref TextWriter f, string strRelativePath)
        {
            f.WriteLine(string.Format("[RGB565.{0}LiftDir]", m_fileSectionPrefix));
            f.WriteLine(string.Format("Used={0}", base.Used));
            WriteConfigRect(f);
            f.WriteLine(string.Format("{0}AnimationType={1}", m_fileSectionPrefix, m_AnimationType));
            if (Properties.Settings.Default.Resolution == "TFT70P")
                f.WriteLine(string.Format("{0}AnimationVel={1}", m_fileSectionPrefix, m_AnimationSpeed));
            f.WriteLine(string.Format("MinIdx_{0}LiftDirArrow={1}", m_fileSectionPrefix, MinIdx));
            f.WriteLine(string.Format("MaxIdx_{0}LiftDirArrow={1}", m_fileSectionPrefix, MaxIdx));
            string strTmpColor = string.Format("{0};", base.get_TransparentColor(0));
            string strTmpBpp = string.Format("{0};", base.get_ExportedBmpBpp(0));
            // The lists cover indexes 0 through MaxIdx inclusive, separated by semicolons with
            // none trailing: with MaxIdx = 12, index 0 is written first, the loop adds 1 to 11,
            // and 12 is appended last, giving 13 values.
            for (int i = 1; i < MaxIdx; i++)
            {
                strTmpColor += string.Format("{0};", base.get_TransparentColor(i));
                strTmpBpp += string.Format("{0};", base.get_ExportedBmpBpp(i));
            }
            strTmpColor += string.Format("{0}", base.get_TransparentColor((int)MaxIdx));
            strTmpBpp += string.Format("{0}", base.get_ExportedBmpBpp((int)MaxIdx));
            f.WriteLine(string.Format("TransparentColor={0}", strTmpColor));
            f.WriteLine(string.Format("BitmapsBpp={0}", strTmpBpp));

            for (int i = 0; i < m_NumFramesUp; i++)
            {
                // Up frames use the loop index directly as the image slot; an empty exported name
                // is written as "?" instead of a path, and both the relative path and the name
                // have forward slashes turned into backslashes.
                if (m_ExportedImagesNames[i] != "")
                {
                    f.WriteLine(string.Format("ID_{0}LiftUpArrow_Image{1}={2}{3}", 
                        m_fileSectionPrefix, 
                        i, 
                        strRelativePath.Replace('/', '\\'), 
                        m_ExportedImagesNames[i].Replace('/', '\\')));
                }
                else
                {
                    f.WriteLine(string.Format("ID_{0}LiftUpArrow_Image{1}=?", m_fileSectionPrefix, i));
                }
            }
            for (int i = 0; i < m_NumFramesDown; i++)
            {
                // Down frame numbers restart at 0 in the key, while the image slot comes from
                // ImageIndexOfFrameDown.
                int img = ImageIndexOfFrameDown(i);
                if (m_ExportedImagesNames[img] != "")
                {
                    f.WriteLine(string.Format("ID_{0}LiftDownArrow_Image{1}={2}{3}",
                        m_fileSectionPrefix,
                        i,
                        strRelativePath.Replace('/', '\\'),
                        m_ExportedImagesNames[img].Replace('/', '\\')));
                }
                else
                {
                    f.WriteLine(string.Format("ID_{0}LiftDownArrow_Image{1}=?", m_fileSectionPrefix, i));
                }
            }
            // The up-down static image line is written in every case; the up and down static lines
            // below are left out entirely, not written as "?", when the exported name array does
            // not reach their slot.
            if (m_ExportedImagesNames[ImageIndexOfStaticImage(0)] != "")
            {
                f.WriteLine(string.Format("ID_{0}LiftFixUpDownArrow_Image={1}{2}",
                        m_fileSectionPrefix, 
                        strRelativePath.Replace('/', '\\'),
                        m_ExportedImagesNames[ImageIndexOfStaticImage(0)].Replace('/', '\\')));
            }
            else
            {
                f.WriteLine(string.Format("ID_{0}LiftFixUpDownArrow_Image=?", m_fileSectionPrefix));
            }
            if (m_ExportedImagesNames.Length > ImageIndexOfStaticImage(1))
            {
                if (m_ExportedImagesNames[ImageIndexOfStaticImage(1)] != "")
                {
                    f.WriteLine(string.Format("ID_{0}LiftFixUpArrow_Image={1}{2}",
                            m_fileSectionPrefix, 
                            strRelativePath.Replace('/', '\\'),
                            m_ExportedImagesNames[ImageIndexOfStaticImage(1)].Replace('/', '\\')));
                }
                else
                {
                    f.WriteLine(string.Format("ID_{0}LiftFixUpArrow_Image=?", m_fileSectionPrefix));
                }
            }
            if (m_ExportedImagesNames.Length > ImageIndexOfStaticImage(2))
            {
                if (m_ExportedImagesNames[ImageIndexOfStaticImage(2)] != "")
                {
                    f.WriteLine(string.Format("ID_{0}LiftFixDownArrow_Image={1}{2}",
                            m_fileSectionPrefix, 
                            strRelativePath.Replace('/', '\\'),
                            m_ExportedImagesNames[ImageIndexOfStaticImage(2)].Replace('/', '\\')));
                }
                else
                {
                    f.WriteLine(string.Format("ID_{0}LiftFixDownArrow_Image=?", m_fileSectionPrefix));
                }
            }
            // The blank line ends the section.
            f.WriteLine();
        }

    }
}
