/*
 * Abstract base for rectangles that show one of several background images. It draws the selected
 * bitmap, exports every filled slot as an RGB565 bitmap file, and writes and reads image paths as
 * key=value lines of a temporary section. Slot positions are kept throughout, so a file name or
 * key always carries the slot index even when earlier slots are empty. The key scheme follows
 * m_strFileSection, m_strImageDescriptorPrefix and m_strImageDescriptors, which a subclass such as
 * BackgroundDisplayRect sets in its constructor.
 */
using System;
using System.Collections.Generic;
using System.Text;
using LordaLia.Drawing.DisplayRects;
using System.Drawing;
using System.IO;
using LordaLia.Forms;
using System.Windows.Forms;
using TFTDisplayEditor_7_inches;
using System.Drawing.Imaging;

namespace TFTDisplayEditor_7_inches.DisplayRects.Image
{
    public abstract class BackgroundImageDisplayRect : ImageDisplayRect2
    {
        public BackgroundImageDisplayRect(bool testForIntersect, bool usedAsDefault)
            : base(testForIntersect, usedAsDefault, null, false)
        {
            m_BackColor = Color.Black;
        }

        /// <summary>
        /// Rulers are drawn before the bitmap check, so they appear even when the selected slot has
        /// no bitmap. For _90deg and _270deg a copy is turned with Rotate90FlipNone, so the stored
        /// bitmap keeps its orientation, and the copy is disposed after drawing. Other rotations
        /// draw the stored bitmap as it is.
        /// </summary>
        public override void Draw(ref Graphics gr, StandardRotations rotation)
        {
            DrawMillimeteredRulers(gr, false);
            Bitmap bmp = m_Bitmaps[(int)SelectedImage];
            if (bmp == null)
                return;
            // This sets the resolution on the stored bitmap itself, not on a copy.
            bmp.SetResolution(96, 96);
            if (rotation == StandardRotations._90deg || rotation == StandardRotations._270deg)
            {
                bmp = new Bitmap(bmp);
                bmp.RotateFlip(RotateFlipType.Rotate90FlipNone);
            }
            gr.DrawImage(bmp, ViewRect);
            if (!object.ReferenceEquals(bmp, m_Bitmaps[(int)SelectedImage]))
            {
                bmp.Dispose();
            }
        }

        /// <summary>
        /// Writes each non-empty image as an RGB565 bitmap sized to DisplayRect, with width and
        /// height swapped for 90 and 270 degrees. For example, a 480x272 rect exported at _90deg
        /// gives a 272x480 file. The index i follows m_Images, so file names keep their slot
        /// numbers even when slots are skipped.
        /// </summary>
        public void ExportBitmapsFor43Inches(string strPath, StandardRotations rotation, ITextLogger logger)
        {
            int i = 0;
            int outW, outH;
            Bitmap outBmp, origBmp;
            Graphics gr;
            foreach(string path in m_Images)
            {
                if (path != "")
                {
                    outW = DisplayRect.Width;
                    outH = DisplayRect.Height;
                    if (rotation == StandardRotations._90deg || rotation == StandardRotations._270deg)
                    {
                        outW = DisplayRect.Height;
                        outH = DisplayRect.Width;
                    }
                    outBmp = new Bitmap(outW, outH, PixelFormat.Format16bppRgb565);
                    outBmp.SetResolution(96, 96);
                    gr = Graphics.FromImage(outBmp);
                    // The cached bitmap is used when present. Otherwise the file at path is loaded
                    // for this export only.
                    origBmp = get_Bitmap(i);
                    if (origBmp == null)
                    {
                        try
                        {
                            origBmp = System.Drawing.Image.FromFile(path) as Bitmap;
                        }
                        catch
                        {
                            // An unreadable file is skipped without being logged. On this path i
                            // is still incremented so later images keep their index, but
                            // gr and outBmp are not disposed.
                            i++;
                            continue;
                        }
                    }
                    if (rotation != StandardRotations._0deg)
                    {
                        // When origBmp is the cached bitmap, rotation is done on a copy so the
                        // slot's bitmap is not turned by the export. A bitmap loaded from file is
                        // rotated in place.
                        if (object.ReferenceEquals(origBmp, get_Bitmap(i)))
                        {
                            origBmp = new Bitmap(origBmp);
                        }
                        if (rotation == StandardRotations._90deg)
                        {
                            origBmp.RotateFlip(RotateFlipType.Rotate90FlipNone);
                        }
                        else if (rotation == StandardRotations._180deg)
                        {
                            origBmp.RotateFlip(RotateFlipType.Rotate180FlipNone);
                        }
                        else if (rotation == StandardRotations._270deg)
                        {
                            origBmp.RotateFlip(RotateFlipType.Rotate270FlipNone);
                        }
                    }
                    // DrawImage scales the source to fill outW by outH, so an image of another
                    // size is stretched to the rect.
                    gr.DrawImage(origBmp, 0, 0, outW, outH);
                    // strPath is joined to the name without a separator, so it must already end
                    // with one.
                    ImageDisplayRect.Save16BitsBitmap(outBmp, String.Format("{0}{1}", strPath, get_ImageName(i, "bmp")));
                    gr.Dispose();
                    outBmp.Dispose();
                    // Only copies and file-loaded bitmaps are disposed; the cached bitmap stays in
                    // use by the slot.
                    if (!object.ReferenceEquals(origBmp, get_Bitmap(i)))
                    {
                        origBmp.Dispose();
                    }
                }
                i++;
            }
        }

        /// <summary>
        /// Blank slots are skipped, but the key keeps the slot index. With a prefix set, slot 2 is
        /// written as ID_FixedBkGnd_Image2=... even if slot 1 is empty.
        /// </summary>
        public override void SaveTempFile(ref TextWriter f)
        {
            f.WriteLine(m_strFileSection);
            String descbuff = "";
            for (int i = 0; i < m_Images.Length; i++)
            {
                if(m_Images[i].Trim() == "")
                    continue;
                if (m_strImageDescriptorPrefix != "" && m_strImageDescriptors[0] == "")
                {
                    descbuff = String.Format("{0}{1}", m_strImageDescriptorPrefix, i);
                }
                else if (m_strImageDescriptorPrefix == "" && m_strImageDescriptors[0] != "")
                {
                    descbuff = String.Format("{0}", m_strImageDescriptors[i]);
                }
                f.WriteLine(String.Format("{0}={1}", descbuff, m_Images[i]));
            }
            f.WriteLine();
        }

        /// <summary>
        /// Builds the same keys as SaveTempFile for slots 0 to m_nImagesNum - 1. A slot whose key
        /// is absent is set to "", so slots missing from the file are cleared rather than kept.
        /// </summary>
        public override void LoadTempFile(StringBuilder fileContent)
        {
            Dictionary<string, string> dict = Global.ReadProjectFileSection(fileContent, m_strFileSection);
            for (Int16 i = 0; i < m_nImagesNum; i++)
            {
                string descbuff = "";
                if (m_strImageDescriptorPrefix != "" && m_strImageDescriptors[0] == "")
                {
                    descbuff = String.Format("{0}{1}", m_strImageDescriptorPrefix, i);
                }
                else if (m_strImageDescriptorPrefix == "" && m_strImageDescriptors[0] != "")
                {
                    descbuff = m_strImageDescriptors[(int)i];
                }
                string value;
                dict.TryGetValue(descbuff, out value);
                if (value != null)
                {
                    set_Image(i, value);
                }
                else
                    set_Image(i, "");
            }
        }
    }
}
