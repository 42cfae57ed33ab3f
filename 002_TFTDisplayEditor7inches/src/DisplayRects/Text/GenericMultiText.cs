/*
 * Builds a text display item that holds several preview texts, each with its own image descriptor,
 * and hands drawing and config output to the base text class. The constructor sizes the descriptor
 * array and fills it with generated names, except for the lift state message at TFT43P resolution,
 * which gets eleven fixed names. DeepCopy builds a fresh item, then copies the rectangle, font,
 * brush and preview texts onto it. WriteConfig swaps in numbered names for that special case only
 * while writing.
 */
using System;
using System.Drawing;
using System.IO;
using LordaLia.Drawing.DisplayRects;

namespace TFTDisplayEditor_7_inches.DisplayRects.Text
{
    public class GenericMultiText : GenericText
    {
        /// <summary>
        /// Both the base prefix argument and m_Prefix use the same pattern, so sectionPrefix "A"
        /// with sectionDescriptor "B" gives "ID_AB_", and descriptors "ID_AB_Text0", "ID_AB_Text1"
        /// and so on.
        /// </summary>
        public GenericMultiText(
            DisplayItem itemName,
            string fileSectionHeader,
            string imageDescriptor,
            string sectionPrefix,
            string sectionDescriptor,
            IDX associatedRowIndex,
            bool testForIntersect,
            int previewTextsCount,
            bool usedAsDefault,
            string parentScreenName) : base(itemName, associatedRowIndex, testForIntersect, fileSectionHeader, imageDescriptor,
                String.Format("ID_{0}{1}_", sectionPrefix, sectionDescriptor), -1, usedAsDefault, parentScreenName)
        {
            //Image Section Name
            m_strFileSection = fileSectionHeader;
            //sub image section prefix
            m_Prefix = String.Format("ID_{0}{1}_", sectionPrefix, sectionDescriptor);

            if (itemName == DisplayItem.LiftStateMessage)
            {
                if (Properties.Settings.Default.Resolution == "TFT43P")
                {
                    // This branch ignores previewTextsCount and always ends with exactly eleven
                    // slots, all overwritten below.
                    Array.Resize(ref m_strImageDescriptors, 11);
                    m_strImageDescriptors[0] = "AlarmActiveText";
                    m_strImageDescriptors[1] = "AlarmReceivedText";
                    m_strImageDescriptors[2] = "EmergencyText";
                    m_strImageDescriptors[3] = "ErrorText";
                    m_strImageDescriptors[4] = "FireFightersText";
                    m_strImageDescriptors[5] = "FullLoadText";
                    m_strImageDescriptors[6] = "InitText";
                    m_strImageDescriptors[7] = "MaintenanceText";
                    m_strImageDescriptors[8] = "OutOfServiceText";
                    m_strImageDescriptors[9] = "OverloadText";
                    m_strImageDescriptors[10] = "ReservedText";
                }
                else
                {
                    // A count of zero leaves an empty array, and a negative count makes
                    // Array.Resize throw ArgumentOutOfRangeException.
                    Array.Resize(ref m_strImageDescriptors, previewTextsCount);

                    for (var i = 0; i < previewTextsCount; i++)
                    {
                        m_strImageDescriptors[i] = String.Format("ID_{0}{1}_Text{2}", sectionPrefix, sectionDescriptor, i);
                    }

                }

            }
            else
            {
                Array.Resize(ref m_strImageDescriptors, previewTextsCount);

                for (var i = 0; i < previewTextsCount; i++)
                {
                    m_strImageDescriptors[i] = String.Format("ID_{0}{1}_Text{2}", sectionPrefix, sectionDescriptor, i);
                }
            }
        }

        public override DisplayRect DeepCopy()
        {
            // With an empty prefix and descriptor, the copy's generated names follow the pattern
            // "ID__Text0" unless it is the TFT43P lift message, and only the flag for the current
            // orientation is passed on.
            var retObject = new GenericMultiText(ItemName, m_strFileSection, m_strImageDescriptors[0], "", "",
                (IDX)AssociatedRowIndex, false, this.PreviewTextCount, this.get_UsedAsDefault(Global.IsDisplayVertical ? 1 : 0), "");

            retObject.DisplayRect = new Rectangle(
                m_DisplayRect.Left,
                m_DisplayRect.Top,
                m_DisplayRect.Width,
                m_DisplayRect.Height);

            retObject.Used = Used;
            // New Font and SolidBrush objects mean that disposing the copy's font or brush leaves
            // the source's untouched.
            retObject.FontStyle = new Font(FontStyle, FontStyle.Style);
            retObject.FontColor = new SolidBrush(this.FontColor.Color);
            retObject.m_PreviewTextCount = this.m_PreviewTextCount;
            for (var i = 0; i < PreviewTextCount; i++) retObject.set_PreviewText(i, this.get_PreviewText(i));

            return retObject;
        }

        public override void WriteConfig(ref TextWriter f, string strRelativePath)
        {
            // The config file needs numbered names, while the in-memory array keeps the readable
            // ones, so they are backed up and put back after writing.
            if (ItemName == DisplayItem.LiftStateMessage && Properties.Settings.Default.Resolution == "TFT43P")
            {
                var origNames = new string[11];
                m_strImageDescriptors.CopyTo(origNames, 0);
                // For example, slot 3 "ErrorText" is written out as "ID_LiftStateMsg_Text3".
                for (var i = 0; i < 11; i++) m_strImageDescriptors[i] = String.Format("ID_LiftStateMsg_Text{0}", i);
                base.WriteConfig(ref f, strRelativePath);

                origNames.CopyTo(m_strImageDescriptors, 0);
            }
            else base.WriteConfig(ref f, strRelativePath);
        }


        }
}
