/*
 * Represents one numbered custom animation on a display screen and maps it to and from a
 * "[RGB565.{prefix}CustomAnimation{n}]" project file section. The constructor derives every
 * section and key name from the prefix and the animation index. Load reads that section and
 * restores the frame count, animation type, speed and friendly name, and Save writes those extras
 * through the base class. WriteConfig emits a flat key list for the target configuration. Load and
 * Save keep m_AdditionalEsportableInfo only for the duration of the base call and reset it to null
 * afterwards.
 */
using System;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.IO;
using System.Linq;
using System.Text;

using LordaLia.Drawing.DisplayRects;
using LordaLia.Drawing.DisplayRects.Utilities;

using TFTDisplayEditor_7_inches.Properties;

namespace TFTDisplayEditor_7_inches.DisplayRects.Image
{
    public class GenericAnimation : AnimatedImageDisplayRect
    {
        /// <summary>
        /// Custom animation number, embedded in every section and key name; a negative value
        /// suppresses the friendly name in both Load and Save.
        /// </summary>
        private int m_Index;
        public int Index { get { return m_Index; } }

        public GenericAnimation(DisplayItem itemName, IDX associatedRowIndex, bool testForIntersect, string fileSectionPrefix, string imageDescriptor, int customAnimationIndex, bool usedAsDefault, string parentScreenName)
            : base(testForIntersect, usedAsDefault, parentScreenName)
		{
            m_Index = customAnimationIndex;
            m_ItemName = itemName;
            m_AssociatedRowIndex = (int)associatedRowIndex;
            // With prefix "P" and index 2 this gives "[RGB565.PCustomAnimation2]"; Load and
            // WriteConfig rebuild the same string, so all three formats must stay in step.
            m_strFileSection = string.Format("[RGB565.{0}CustomAnimation{1}]", fileSectionPrefix, customAnimationIndex);
            m_fileSectionPrefix = fileSectionPrefix;
            m_strMinIdxDescriptor = string.Format("MinIdx_{0}CustomAnimation{1}", fileSectionPrefix, customAnimationIndex);
            m_strMaxIdxDescriptor = string.Format("MaxIdx_{0}CustomAnimation{1}", fileSectionPrefix, customAnimationIndex);
            m_strImageDescriptorPrefix = "";
            // Only slot 0 is taken from the caller; BuildImageDescriptor formats the descriptor
            // for any frame index.
            m_strImageDescriptors[0] = imageDescriptor;
            m_strDefaultRelImagePath = "/sys/";
            m_bExportUsed = true;
            m_bExportDisplayRect = true;
            m_bExportIdxs = true;
            m_bExportImages = true;
        }

        /// <summary>
        /// Example: prefix "P", animation 2, frame 3 gives "ID_PCustomAnimation2_Image3".
        /// </summary>
        public override string BuildImageDescriptor(int index)
        {
            return string.Format("ID_{0}CustomAnimation{1}_Image{2}", m_fileSectionPrefix, m_Index, index);
        }

        public override void Load(StringBuilder fileContent, string strPath = "")
        {
            // A null result (section missing) skips the frame count update below, but base.Load
            // still runs.
            NameValueCollection descriptors = Utilities.ReadProjectFileSection(fileContent, string.Format("[RGB565.{0}CustomAnimation{1}]", m_fileSectionPrefix, m_Index));

            if (null != descriptors && null != WrappingDisplayParameter)
            {
                TargetDisplayParameter tmpPar = WrappingDisplayParameter as TargetDisplayParameter;

                try
                {
                    // NumFramesUp is MaxIdx plus one, so MaxIdx=4 yields "5"; a missing or
                    // non-numeric key, a failed cast or no matching detail throws, is swallowed,
                    // and leaves the previous value in place.
                    string thisIdxName = string.Format("MaxIdx_{0}CustomAnimation{1}", m_fileSectionPrefix, m_Index);
                    (tmpPar.Details.First(p => p.PropertyName == TargetDisplayParameter.PropertyNames.NumFramesUp)).Value = (int.Parse(descriptors[thisIdxName]) + 1).ToString();
                }
                catch { }
            }

            // Restituisco le info riguardanti la velocità di animazione e la sua tipologia
            m_AdditionalEsportableInfo = new Microsoft.VisualBasic.Collection();
            // Seeded with the three key names before base.Load; after that call, items 1 to 3 of
            // the 1-based VB Collection are parsed as type, speed and name.
            m_AdditionalEsportableInfo.Add("AnimationType");
            m_AdditionalEsportableInfo.Add("AnimationVel");
            m_AdditionalEsportableInfo.Add("FriendlyName");


            base.Load(fileContent, strPath);
            try
            {
                // Each parse failure has its own fallback: type Frames, speed 200, and the
                // localized CUSTOM_ANIMATION text plus the index as the name, e.g. "<text> 2".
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
            if (m_Index > -1)
            {
                try
                {
                    this.FriendlyName = m_AdditionalEsportableInfo[3].ToString();
                }
                catch
                {
                    this.FriendlyName = string.Format("{0} {1}", Global.Strings("CUSTOM_ANIMATION"), m_Index);
                }
            }

            // Reset so the collection exists only while Load or Save is running.
            m_AdditionalEsportableInfo.Clear();
            m_AdditionalEsportableInfo = null;
        }

        public override void Save(ref TextWriter f, string strPath = "", bool bForceBmpExt = false, bool bForcePngExt = false, bool bRemoveDuplicateNames = false)
        {
            m_AdditionalEsportableInfo = new Microsoft.VisualBasic.Collection();
            // Entries are key=value strings, e.g. "AnimationVel=200", set up before the base Save
            // call.
            m_AdditionalEsportableInfo.Add(string.Format("AnimationType={0}", AnimationType), null, null, null);
            m_AdditionalEsportableInfo.Add(string.Format("AnimationVel={0}", AnimationSpeed), null, null, null);
            if (m_Index > -1) m_AdditionalEsportableInfo.Add(string.Format("FriendlyName={0}", FriendlyName), null, null, null);
            base.Save(ref f, strPath, bForceBmpExt, bForcePngExt, bRemoveDuplicateNames);
            m_AdditionalEsportableInfo.Clear();
            m_AdditionalEsportableInfo = null;
        }

        public void WriteConfig(ref TextWriter f, string strRelativePath)
        {
            // Writes the same section header that Load reads, followed by Used and the rectangle.
            f.WriteLine(string.Format("[RGB565.{0}CustomAnimation{1}]", m_fileSectionPrefix, m_Index));
            f.WriteLine(string.Format("Used={0}", Used));

            WriteConfigRect(f);

            f.WriteLine(string.Format("ID_{0}CustomAnimation{1}_AnimationType={2}", m_fileSectionPrefix, m_Index, m_AnimationType));
            f.WriteLine(string.Format("ID_{0}CustomAnimation{1}_Vel={2}", m_fileSectionPrefix, m_Index, m_AnimationSpeed));
            f.WriteLine(string.Format("MinIdx_{0}CustomAnimation{1}={2}", m_fileSectionPrefix, m_Index, MinIdx));
            f.WriteLine(string.Format("MaxIdx_{0}CustomAnimation{1}={2}", m_fileSectionPrefix, m_Index, MaxIdx));

            // Transparency colors and bitmap depths are joined with ';' for frames 0 through
            // MaxIdx, so MaxIdx=2 gives three values such as "a;b;c".
            string colorStr = string.Format("{0}", base.get_TransparentColor(0));
            string bppStr = string.Format("{0}", base.get_ExportedBmpBpp(0));
            for (int i = 1; i <= this.MaxIdx; i++)
            {
                colorStr += string.Format(";{0}", base.get_TransparentColor(i));
                bppStr += string.Format(";{0}", base.get_ExportedBmpBpp(i));
            }
            f.WriteLine(string.Format("TransparentColor={0}", colorStr));
            f.WriteLine(string.Format("BitmapsBpp={0}", bppStr));

            // One image line per up-frame; slashes become backslashes in both the relative path
            // and the exported name, and a frame with no exported name is written as "?".
            for (int i = 0; i < this.m_NumFramesUp; i++)
            {
                if (m_ExportedImagesNames[i] != "") f.WriteLine(string.Format("ID_{0}CustomAnimation{1}_Image{2}={3}{4}", m_fileSectionPrefix, m_Index, i, strRelativePath.Replace('/', '\\'), m_ExportedImagesNames[i].Replace('/', '\\')));
                else f.WriteLine(string.Format("ID_{0}CustomAnimation{1}_Image{2}=?", m_fileSectionPrefix, m_Index, i));
            }
            f.WriteLine();
        }

    }
}
