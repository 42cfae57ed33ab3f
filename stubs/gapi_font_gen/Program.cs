// Stand-in for the maker's font generator gapi_font_gen.exe, which the font export (003 TextDisplayRect.ExportEfnt)
// starts from the program's folder. The device's .efnt format is not to be had: this writes a plain layout of
// its own. Command: -e -R 4BPP -o "<base>" -i <chars file> -p <size> "<font.ttf>"
// <base>.efnt holds the number of characters (Int32), then for each character of the UTF-8 chars file its code
// (UInt16), width and height in pixels (UInt16 each) and its pixels row by row, 4-bit grey (0 = background,
// 15 = full ink), two to a byte with the first in the high nibble; little-endian. The characters are drawn with
// System.Drawing from that font file at that size in points.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Text;
using System.Globalization;
using System.IO;
using System.Text;

namespace GapiFontGenStandIn
{
    static class Program
    {
        static int Main(string[] args)
        {
            Dictionary<string, string> options = new Dictionary<string, string>();
            for (int i = 0; i + 1 < args.Length - 1; i++)
                if (args[i] == "-o" || args[i] == "-i" || args[i] == "-p" || args[i] == "-R")
                    options[args[i]] = args[++i];

            float size;
            // The size comes formatted with the editor's culture, so it may have a decimal comma
            if (args.Length < 1 || !options.ContainsKey("-o") || !options.ContainsKey("-i") || !options.ContainsKey("-p")
                || !float.TryParse(options["-p"].Replace(',', '.'), NumberStyles.Float, CultureInfo.InvariantCulture, out size))
            {
                Console.Error.WriteLine("usage: gapi_font_gen -e -R 4BPP -o <base> -i <chars file> -p <size> <font.ttf>");
                return 1;
            }

            try
            {
                string chars = File.ReadAllText(options["-i"], Encoding.UTF8).Replace("\r", "").Replace("\n", "");
                using (PrivateFontCollection fonts = new PrivateFontCollection())
                {
                    fonts.AddFontFile(args[args.Length - 1]);
                    FontStyle style = AvailableStyle(fonts.Families[0]);
                    Font font = new Font(fonts.Families[0], size, style, GraphicsUnit.Point);
                    try { font.GetHeight(); }
                    catch (ArgumentException)
                    {
                        // libgdiplus (Mono) does not draw with a font loaded from a file: the
                        // installed font of the same name is drawn instead
                        font.Dispose();
                        font = new Font(fonts.Families[0].Name, size, style, GraphicsUnit.Point);
                    }
                    using (font)
                        WriteEfnt(options["-o"] + ".efnt", chars, font);
                }
            }
            catch (Exception ex)
            {
                Console.Error.WriteLine(ex.Message);
                return 2;
            }
            return 0;
        }

        static FontStyle AvailableStyle(FontFamily family)
        {
            foreach (FontStyle style in new FontStyle[] { FontStyle.Regular, FontStyle.Bold, FontStyle.Italic })
                if (family.IsStyleAvailable(style))
                    return style;
            return FontStyle.Bold | FontStyle.Italic;
        }

        static void WriteEfnt(string fileName, string chars, Font font)
        {
            StringFormat format = new StringFormat(StringFormat.GenericTypographic);
            format.FormatFlags |= StringFormatFlags.MeasureTrailingSpaces;

            using (BinaryWriter efnt = new BinaryWriter(File.Create(fileName)))
            using (Bitmap measureBitmap = new Bitmap(1, 1))
            using (Graphics measure = Graphics.FromImage(measureBitmap))
            {
                efnt.Write(chars.Length);
                foreach (char c in chars)
                {
                    SizeF size = measure.MeasureString(c.ToString(), font, PointF.Empty, format);
                    int width = Math.Max(1, (int)Math.Ceiling(size.Width));
                    int height = Math.Max(1, (int)Math.Ceiling(size.Height));
                    efnt.Write((ushort)c);
                    efnt.Write((ushort)width);
                    efnt.Write((ushort)height);

                    using (Bitmap glyph = new Bitmap(width, height))
                    {
                        using (Graphics g = Graphics.FromImage(glyph))
                        {
                            g.Clear(Color.Black);
                            g.TextRenderingHint = TextRenderingHint.AntiAlias;
                            g.DrawString(c.ToString(), font, Brushes.White, 0, 0, format);
                        }

                        byte[] pixels = new byte[(width * height + 1) / 2];
                        for (int n = 0; n < width * height; n++)
                        {
                            Color pixel = glyph.GetPixel(n % width, n / width);
                            int grey = (pixel.R + pixel.G + pixel.B) / 3 >> 4;
                            pixels[n / 2] |= (byte)(n % 2 == 0 ? grey << 4 : grey);
                        }
                        efnt.Write(pixels);
                    }
                }
            }
        }
    }
}
