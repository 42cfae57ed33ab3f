/*
 * A text area on a screen layout that carries an optional custom message index, a friendly name
 * and a key prefix, and writes itself to project files and to device configuration files. The
 * constructor fills the inherited section header, image descriptor and export flags. Load and Save
 * wrap the base routines, creating m_AdditionalEsportableInfo for the duration of the call when it
 * is null and discarding it afterwards; Load reads its first item back as the friendly name.
 * WriteConfig emits a key=value section whose font and colour keys depend on the Resolution
 * setting, flattening multi-line preview text through formatCarriageReturns. MeasureFor43Inches
 * sizes train-name and floor-message areas from the widest floor table entry, clamped to the area
 * limits.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Drawing;
using System.Runtime.InteropServices;
using LordaLia.Drawing.DisplayRects;
using LordaLia.Drawing.DisplayRects.Utilities;

namespace TFTDisplayEditor_7_inches.DisplayRects.Text
{
    public class GenericText : TextDisplayRect
    {
        /// <summary>
        /// Custom message index. The default of -1 marks a plain text area, and the friendly name
        /// handling in Load and Save runs only when the index is 0 or above.
        /// </summary>
        public int Index
        {
            get { return m_Index; }
        }
        protected int m_Index = -1; // custom flottante
        public string FriendlyName { get; set; }
        /// <summary>
        /// Prepended to the Font, FontColor, TextAlign and Text keys in WriteConfig. It is set only
        /// by the constructor, so copies made by DeepCopy have an empty prefix.
        /// </summary>
        protected string m_Prefix = "";

        #region Int TAG
        public int Tag { get; set; }
        #endregion

        #region Constructor
        /// <summary>
        /// The constructor switches on all three export flags. usedAsDefault sets Used and is also
        /// recorded as the default for the current orientation only.
        /// </summary>
        public GenericText(DisplayItem itemName, IDX associatedRowIndex, bool testForIntersect, string fileSectionHeader, string imageDescriptor,
            string exportPrefix, int customMessageIndex, bool usedAsDefault, string parentScreenName = null)
            : base(testForIntersect, parentScreenName, true)
        {
            m_Index = customMessageIndex;
            m_ItemName = itemName;
            m_AssociatedRowIndex = (int)associatedRowIndex;
            m_strFileSection = fileSectionHeader;
            m_strImageDescriptors[0] = imageDescriptor;
            m_Prefix = exportPrefix;
            m_bExportUsed = true;
            m_bExportDisplayRect = true;
            m_bExportPreviewText = true;
            Used = usedAsDefault;

            // Slot 1 holds the vertical-layout default and slot 0 the horizontal one. The other
            // slot keeps whatever the base class gave it.
            m_bUsedAsDefault[Global.IsDisplayVertical ? 1 : 0] = usedAsDefault;
        }
        #endregion

        #region Deep Copy
        public override DisplayRect DeepCopy()
        {
            // The copy is built with testForIntersect false, an empty prefix, and this area's
            // default for the current orientation. The rectangle, Used flag, font, brush and every
            // preview text are then copied onto it.
            GenericText newDR = new GenericText(m_ItemName, (IDX)m_AssociatedRowIndex, false, m_strFileSection, m_strImageDescriptors[0], "", Index,
                base.get_UsedAsDefault(Global.IsDisplayVertical ? 1 : 0), "");
            newDR.DisplayRect = new Rectangle(m_DisplayRect.Left, m_DisplayRect.Top, m_DisplayRect.Width, m_DisplayRect.Height);
            newDR.Used = this.Used;
            // A new Font and a new SolidBrush are created, so disposing the copy's font or brush
            // leaves the original's objects untouched.
            newDR.FontStyle = new Font(this.FontStyle, this.FontStyle.Style);
            newDR.FontColor = new SolidBrush(this.FontColor.Color);
            for (int i = 0; i < this.PreviewTextCount; i++)
            {
                newDR.set_PreviewText(i, this.get_PreviewText(i));
            }

            return newDR;
        }
        #endregion
        #region Export Bitmaps
        /// <summary>
        /// Forwards unchanged to the base export, as does Export2ColorsBitmaps below.
        /// </summary>
        public override void ExportBitmaps(string Path, System.Drawing.Imaging.PixelFormat PixelFormat,
            ref System.Drawing.Imaging.ImageCodecInfo encode, ref System.Drawing.Imaging.EncoderParameters Prms, 
            [Optional, DefaultParameterValue(false)] bool bRotate, ref string[] pItems, ref string[] pFileNames, LordaLia.Forms.ITextLogger logger)
        {
            base.ExportBitmaps(Path, PixelFormat, ref encode, ref Prms, bRotate, ref pItems, ref pFileNames, logger);
        }

        public override void Export2ColorsBitmaps(string Path, System.Drawing.Imaging.PixelFormat PixelFormat,
            ref System.Drawing.Imaging.ImageCodecInfo encode, ref System.Drawing.Imaging.EncoderParameters Prms, 
            [Optional, DefaultParameterValue(false)] bool bRotate, ref string[] pItems, ref string[] pFileNames, LordaLia.Forms.ITextLogger logger)
        {
            base.Export2ColorsBitmaps(Path, PixelFormat, ref encode, ref Prms, bRotate, ref pItems, ref pFileNames, logger);
        }
        #endregion

        #region Load From Project
        public override void Load(StringBuilder fileContent, string strPath = "")
        {
            bool bSetNull = false;
            // The collection is created only when none exists. A collection supplied beforehand is
            // used as it is and is not cleared at the end.
            if (m_AdditionalEsportableInfo == null)  // salva questa info da parte
            {
                bSetNull = true;
                m_AdditionalEsportableInfo = new Microsoft.VisualBasic.Collection();
                if (m_Index > -1)
                    m_AdditionalEsportableInfo.Add(string.Format("FriendlyName"));
            }
            // Floor messages at TFT43P resolution do not export Used. This matches WriteConfig,
            // which omits the Used line under the same condition.
            if (this.ItemName == DisplayItem.FloorMessage && TFTDisplayEditor_7_inches.Properties.Settings.Default.Resolution == "TFT43P")
                m_bExportUsed = false;
            else
                m_bExportUsed = true;
            base.Load(fileContent, strPath);
            if (m_Index > -1)
            {
                try
                {
                    // Microsoft.VisualBasic.Collection is 1-based, so [1] is the first item. If it
                    // is missing, the catch builds a fallback from the localized CUSTOM_TEXT
                    // string and the index; index 3 gives that string followed by " 3".
                    FriendlyName = m_AdditionalEsportableInfo[1].ToString();
                }
                catch
                {
                    FriendlyName = string.Format("{0} {1}", Global.Strings("CUSTOM_TEXT"), m_Index);
                }
            }

            // torna l'info a null
            if (bSetNull)
            {
                // Restores the null state so that a later Load or Save call builds its own
                // collection again.
                if (m_AdditionalEsportableInfo != null)
                    m_AdditionalEsportableInfo.Clear();
                m_AdditionalEsportableInfo = null;
            }
        }
        #endregion

        #region Save CFG
        public override void Save(ref System.IO.TextWriter f, string strPath = "", bool bForceBmpExt = false, bool bForcePngExt = false, bool bRemoveDuplicateNames = false)
        {
            bool bSetNull = false;
            // Same wrapping as in Load, except the entry written for custom messages is
            // "FriendlyName=" followed by the current name.
            if (m_AdditionalEsportableInfo == null)  // salva questa info da parte
            {
                bSetNull = true;
                m_AdditionalEsportableInfo = new Microsoft.VisualBasic.Collection();
                if (m_Index > -1)
                    m_AdditionalEsportableInfo.Add(String.Format("FriendlyName={0}", FriendlyName));
            }
            base.Save(ref f, strPath, bForceBmpExt, bForcePngExt, bRemoveDuplicateNames);

            // torna l'info a null
            if (bSetNull)
            {
                if (m_AdditionalEsportableInfo != null)
                    m_AdditionalEsportableInfo.Clear();
                m_AdditionalEsportableInfo = null;
            }
        }
        #endregion

        #region WriteConfig
        public virtual void WriteConfig(ref System.IO.TextWriter f, string strRelativePath)
        {
            // The section starts with its header line and ends with the blank line written at the
            // end of the method.
            f.WriteLine(m_strFileSection);

            if (this.ItemName != DisplayItem.FloorMessage || TFTDisplayEditor_7_inches.Properties.Settings.Default.Resolution != "TFT43P")
                f.WriteLine(String.Format("Used={0}", Used));

            f.WriteLine(String.Format("DisplayRect.Left={0}", m_DisplayRect.Left));
            f.WriteLine(String.Format("DisplayRect.Top={0}", m_DisplayRect.Top));
            // Rectangle.Right and Bottom are exclusive, so 1 is subtracted to write the last
            // covered pixel. For example, Left 10 with Width 100 is written as Right=109.
            f.WriteLine(String.Format("DisplayRect.Right={0}", m_DisplayRect.Right - 1));
            f.WriteLine(String.Format("DisplayRect.Bottom={0}", m_DisplayRect.Bottom - 1));
            f.WriteLine(String.Format("TransparentColor={0}", TransparentColor));
            // TFT28P writes a fixed font folder path instead of the exported font file name.
            // TFT43P writes the font file name and the 16-bit colour description. Any other
            // resolution writes separate red, green and blue values plus the size, gradient,
            // shadow and scrolling keys.
            if (TFTDisplayEditor_7_inches.Properties.Settings.Default.Resolution == "TFT28P")
            {
                f.WriteLine(String.Format("{0}Font={1}", m_Prefix, "\\font\\"));
                f.WriteLine(String.Format("{0}FontColor={1}", m_Prefix, FontColorDesc16));
                f.WriteLine(String.Format("{0}TextAlign={1}", m_Prefix, TextAlignment));
            }
            else if (TFTDisplayEditor_7_inches.Properties.Settings.Default.Resolution == "TFT43P")
            {
                f.WriteLine(String.Format("{0}Font={1}", m_Prefix, FontFileNameExported));
                f.WriteLine(String.Format("{0}FontColor={1}", m_Prefix, FontColorDesc16));
                f.WriteLine(String.Format("{0}TextAlign={1}", m_Prefix, TextAlignment));
            }
            else
            {
                f.WriteLine(String.Format("{0}Font={1}", m_Prefix, FontFileNameExported));
                f.WriteLine(String.Format("{0}FontColor_Red={1}", m_Prefix, FontColor.Color.R));
                f.WriteLine(String.Format("{0}FontColor_Green={1}", m_Prefix, FontColor.Color.G));
                f.WriteLine(String.Format("{0}FontColor_Blue={1}", m_Prefix, FontColor.Color.B));
                f.WriteLine(String.Format("{0}TextAlign={1}", m_Prefix, TextAlignment));
                f.WriteLine(String.Format("{0}Size={1}", m_Prefix, FontStyle.Size));
                f.WriteLine(String.Format("{0}Gradient={1}", m_Prefix, UseGradient));
                f.WriteLine(String.Format("{0}Shadow={1}", m_Prefix, UseShadow));
                f.WriteLine(String.Format("{0}Scrolling={1}", m_Prefix, Scrolling));
            }

            // Text lines are skipped for floor messages unless the resolution is TFT70P.
            if (this.ItemName != DisplayItem.FloorMessage || Properties.Settings.Default.Resolution == "TFT70P")
            {
                if (this.PreviewTextCount < 2)  // torna a scriver "Text/Messaggio" se il testo non é multilingua
                {
                    f.WriteLine(String.Format("{0}Text={1}", m_Prefix, formatCarriageReturns(get_PreviewText(0))));
                }
                else  // se é multilingua, scrive il tag appropriato perché ogni lingua sia permutabile liberamente nello screenlayout
                {
                    // Writes each language's text under its own image descriptor key.
                    // m_strImageDescriptors needs at least PreviewTextCount entries.
                    for (int i = 0; i < this.PreviewTextCount; i++)
                        f.WriteLine(String.Format("{0}={1}", m_strImageDescriptors[i], formatCarriageReturns(get_PreviewText(i))));
                }
            }
            f.WriteLine();
        }
        #endregion

        #region Format Carriage Returns
        /// <summary>
        /// Splits on LF, trims CR from each piece and joins the pieces with a literal backslash-n
        /// pair. Empty pieces become a single space. For example, "A\r\n\r\nB" becomes A\n \nB, and
        /// text without any LF is returned untouched, CRs included.
        /// </summary>
        protected string formatCarriageReturns(string textLine)
        {
            string[] tmp = textLine.Split('\x0A');

            if (tmp.Length < 2)
                return textLine;

            StringBuilder sbCR = new StringBuilder();
            string temp = "";

            for (int i = 0; i < tmp.Length - 1; i++)
            {
                temp = tmp[i].Trim('\x0D');
                sbCR.AppendFormat("{0}\\n", temp == "" ? " " : temp);
            }

            temp = tmp[tmp.Length - 1].Trim('\x0D');
            sbCR.AppendFormat("{0}", temp == "" ? " " : temp);
            return sbCR.ToString();
        }
        #endregion
        #region MeasureFor43Inches
        public override Size MeasureFor43Inches(ref Graphics gr, StandardRotations rotation)
        {
            // Only train-name and floor-message areas are measured here; every other item uses the
            // base measurement.
            if (m_ItemName != DisplayItem.TrainName && m_ItemName != DisplayItem.FloorMessage)
                return base.MeasureFor43Inches(ref gr, rotation);

            // The font is scaled by Global.ViewZoom and disposed before returning.
            Font font = new Font(FontStyle.FontFamily, (float)(FontStyle.Size * Global.ViewZoom), FontStyle.Style, FontStyle.Unit);
            string text = "";
            float tempWidth = 0, tempHeight = 0;

            if (m_ItemName == DisplayItem.FloorMessage)
                text = "0";
            else
            {
                text = "0"; // I can leave it as 0.
            }

            string tmpText = text;

            // Measuring "0" first sets a minimum width, so floor texts narrower than one digit
            // never replace it.
            SizeF size = Utilities.MeasureString(gr, text, font, ref tempWidth, ref tempHeight);

            // Defines the lenght of the missing char in the floor names
            if (m_ItemName == DisplayItem.FloorMessage)
            {
                // Floor messages are measured against FloorText and train names against
                // FloorDescription. Only a strictly wider entry replaces the current one, so on a
                // tie the earlier entry is kept.
                for (int i = 0; i < Global.FloorTable.Items.Count; i++)
                {
                    if (Global.FloorTable.Items[i].FloorText != null && Global.FloorTable.Items[i].FloorText.Length > 0)
                    {
                        tmpText = Global.FloorTable.Items[i].FloorText;

                        // I don't want to override any variable with the measurement routines, so I use this one.
                        SizeF size_tmp = Utilities.MeasureString(gr, tmpText, font, ref tempWidth, ref tempHeight);
                        if (size_tmp.Width > size.Width)
                        {
                            text = tmpText;
                            size = size_tmp;
                        }
                    }
                }
            }
            else
            {
                for (int i = 0; i < Global.FloorTable.Items.Count; i++)
                {
                    if (Global.FloorTable.Items[i].FloorDescription != null && Global.FloorTable.Items[i].FloorDescription.Length > 0)
                    {
                        tmpText = Global.FloorTable.Items[i].FloorDescription;

                        // I don't want to override any variable with the measurement routines, so I use this one.
                        SizeF size_tmp = Utilities.MeasureString(gr, tmpText, font, ref tempWidth, ref tempHeight);
                        if (size_tmp.Width > size.Width)
                        {
                            text = tmpText;
                            size = size_tmp;
                        }
                    }
                }
            }

            if (text == null)
                text = "";

            tempWidth = 0;
            tempHeight = 0;
            SizeF proposedMaximumSize = Utilities.MeasureString(gr, text, font, ref tempWidth, ref tempHeight);

            int tempEmHeight = font.FontFamily.GetEmHeight(font.Style);
            int tempCellAscent = font.FontFamily.GetCellAscent(font.Style);
            int tempCellDescent = font.FontFamily.GetCellDescent(font.Style);
            // Line height is (ascent + descent) * size / em height. For example, with ascent 1854,
            // descent 434, em 2048 and size 20, this gives about 22.34.
            float tempCellSpacing = (tempCellAscent + tempCellDescent) * font.Size / tempEmHeight;

            List<string> lines = new List<string>();
            // Lines are split on CR only, and any LF left at either end of a piece is trimmed.
            // With more than one line, the width becomes that of the widest line and the height
            // becomes line height times the line count, empty lines included.
            string[] tempLines = text.Split('\r');
            List<SizeF> LinesSizes = new List<SizeF>();
            int tempLinesCount = 0;
            float Width = 0;
            if (tempLines.Length > 1)
            {
                // here I'll define the maximum width of all the line
                foreach (string line in tempLines)
                {
                    lines.Add(line.Trim('\n'));
                    SizeF _size = new SizeF(0, 0);
                    if (line.Trim('\n').Length > 0)
                        _size = Utilities.MeasureString(gr, line.Trim('\n'), font, ref tempWidth, ref tempHeight);

                    LinesSizes.Add(_size);
                    SizeF tempSize = LinesSizes[tempLinesCount];
                    if (tempSize.Width > Width)
                        Width = LinesSizes[tempLinesCount].Width;

                    tempLinesCount++;
                }
                proposedMaximumSize.Width = Width;
                proposedMaximumSize.Height = tempCellSpacing;
                tempCellSpacing *= tempLinesCount;
            }

            font.Dispose();

            // The width and height are clamped to the area limits, and the height always comes
            // from the line spacing rather than from the measured text height.
            if (proposedMaximumSize.Width > LimitRight - LimitLeft)
                proposedMaximumSize.Width = LimitRight - LimitLeft;
            if (tempCellSpacing > LimitBottom - LimitTop)
                tempCellSpacing = (LimitBottom - LimitTop);

            // Ceiling rounds fractional pixels up, so 22.34 becomes 23.
            return new Size((int)Math.Ceiling(proposedMaximumSize.Width), (int)Math.Ceiling(tempCellSpacing));
        }
        #endregion 
    }
}
