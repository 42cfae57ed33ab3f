/*
 * Models a text rect with two preview texts, the second stored under the first descriptor plus
 * "Alt". Project load and save pass the extra FriendlyName and TwoStateEnabled entries to
 * GenericText through m_AdditionalEsportableInfo, which exists only for the duration of each call.
 * Device export writes both texts only when two states are enabled, by narrowing the preview count
 * the base writer sees.
 */
using System;
using System.Text;
using System.Drawing;
using LordaLia.Drawing.DisplayRects;

namespace TFTDisplayEditor_7_inches.DisplayRects.Text
{
    /// <summary>
    /// A custom text with two preview texts. With IsTwoStateEnabled the display alternates them (the
    /// animation preview switches SelectedText between 0 and 1); otherwise only the first is shown.
    /// </summary>
    public class GenericTwoStateText : GenericText
    {
        /// <summary>
        /// Set from the project by Load, written by Save and copied by DeepCopy; when false,
        /// WriteConfig exports only the first text.
        /// </summary>
        public bool IsTwoStateEnabled { get; set; }

        #region Constructor
        public GenericTwoStateText(DisplayItem itemName, IDX associatedRowIndex, bool testForIntersect, string fileSectionHeader, string imageDescriptor,
            string exportPrefix, int customMessageIndex, bool usedAsDefault, string parentScreenName)
            : base(itemName, associatedRowIndex, testForIntersect, fileSectionHeader, imageDescriptor, exportPrefix, customMessageIndex, usedAsDefault, parentScreenName)
        {
            // The second text is kept under the first one's descriptor followed by "Alt".
            Array.Resize(ref m_strImageDescriptors, 2);
            m_strImageDescriptors[1] = String.Format("{0}Alt", imageDescriptor);
            // The count of 2 matches the two descriptors set up above.
            PreviewTextCount = 2;
            set_PreviewText(0, "");
            set_PreviewText(1, "");
        }
        #endregion

        #region Deep Copy
        public override DisplayRect DeepCopy()
        {
            // The copy has intersect testing off and an empty export prefix and parent screen; its
            // default-use flag is read at index 1 for a vertical display, else 0.
            GenericTwoStateText newDR = new GenericTwoStateText(m_ItemName, (IDX)m_AssociatedRowIndex, false, m_strFileSection, m_strImageDescriptors[0], "", Index,
                base.get_UsedAsDefault(Global.IsDisplayVertical ? 1 : 0), "");
            newDR.DisplayRect = new Rectangle(m_DisplayRect.Left, m_DisplayRect.Top, m_DisplayRect.Width, m_DisplayRect.Height);
            newDR.Used = this.Used;
            // New Font and brush objects are built so that the copy and the original hold separate
            // instances.
            newDR.FontStyle = new Font(this.FontStyle, this.FontStyle.Style);
            newDR.FontColor = new SolidBrush(this.FontColor.Color);
            newDR.set_PreviewText(0, this.get_PreviewText(0));
            newDR.set_PreviewText(1, this.get_PreviewText(1));
            newDR.IsTwoStateEnabled = this.IsTwoStateEnabled;

            return newDR;
        }
        #endregion

        #region Load From Project
        public override void Load(StringBuilder fileContent, string strPath = "")
        {
            // The keys are read back by GenericText's Load: FriendlyName first (custom texts only),
            // then TwoStateEnabled.
            m_AdditionalEsportableInfo = new Microsoft.VisualBasic.Collection();
            if (m_Index > -1)
                m_AdditionalEsportableInfo.Add("FriendlyName");
            m_AdditionalEsportableInfo.Add("TwoStateEnabled");

            base.Load(fileContent, strPath);

            try
            {
                // Microsoft.VisualBasic.Collection is 1-based, so the flag is item 2 when
                // FriendlyName comes first and item 1 otherwise. A missing or unparsable value
                // makes the flag false.
                IsTwoStateEnabled = bool.Parse(m_AdditionalEsportableInfo[m_Index > -1 ? 2 : 1].ToString());
            }
            catch
            {
                IsTwoStateEnabled = false;
            }

            // The list lives only for this call.
            m_AdditionalEsportableInfo.Clear();
            m_AdditionalEsportableInfo = null;
        }
        #endregion

        #region Save CFG
        public override void Save(ref System.IO.TextWriter f, string strPath = "", bool bForceBmpExt = false, bool bForcePngExt = false, bool bRemoveDuplicateNames = false)
        {
            m_AdditionalEsportableInfo = new Microsoft.VisualBasic.Collection();
            if (m_Index > -1)
                m_AdditionalEsportableInfo.Add(String.Format("FriendlyName={0}", FriendlyName));
            // A bool formats as True or False, which bool.Parse in Load reads back.
            m_AdditionalEsportableInfo.Add(String.Format("TwoStateEnabled={0}", IsTwoStateEnabled));

            base.Save(ref f, strPath, bForceBmpExt, bForcePngExt, bRemoveDuplicateNames);

            m_AdditionalEsportableInfo.Clear();
            m_AdditionalEsportableInfo = null;
        }
        #endregion

        #region WriteConfig
        /// <summary>
        /// With two states the device gets both texts under their descriptors; with one state it gets
        /// the first text alone, as a single-text field.
        /// </summary>
        public override void WriteConfig(ref System.IO.TextWriter f, string strRelativePath)
        {
            if (IsTwoStateEnabled)
            {
                base.WriteConfig(ref f, strRelativePath);
                return;
            }

            // With one state the base writer sees a single text; the finally block restores the
            // count of 2 even if that write throws.
            m_PreviewTextCount = 1;
            try
            {
                base.WriteConfig(ref f, strRelativePath);
            }
            finally
            {
                m_PreviewTextCount = 2;
            }
        }
        #endregion
    }
}
