/*
 * Reads the data files shipped beside the program for each of the three devices. The index d
 * selects a device, its project folder, its head signature and its panel size from parallel
 * arrays. Each test sets the shared Settings.Resolution through DisplayClassesTests.SetResolution
 * and puts back TFT70P in finally. The Collection attribute keeps these tests from running at the
 * same time as the other tests that change that setting. The project test collects image paths
 * while it loops and opens them only after the resolution has been restored.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text;
using LordaLia.Drawing.DisplayRects;
using TFTDisplayEditor_7_inches;
using TFTDisplayEditor_7_inches.DisplayRects;
using Xunit;
using ProjectFile = LordaLia.Drawing.DisplayRects.Utilities.Utilities;

namespace TFTDisplayEditor.Tests
{
    /// <summary>
    /// The data files shipped beside the program: styles.xml as LoadStyles reads it, and the
    /// default projects (Projects\TFTx.x\default_{h|v}_{lang}.ssd) as the project loading reads
    /// them. The rect classes themselves need Global (WPF) and are read here through the same
    /// section reader and font maker they use.
    /// </summary>
    [Collection("Settings.Resolution")]
    public class DataFilesTests
    {
        /// <summary>
        /// These four arrays are read in parallel by the index d, so their orders must match.
        /// </summary>
        private static readonly string[] Devices = { "TFT28P", "TFT43P", "TFT70P" };
        private static readonly string[] Folders = { "TFT2.8", "TFT4.3", "TFT7.0" };
        private static readonly string[] Signatures = { "TFT 2.8\"", "SSD1906", "TFT 7.0\"" };
        /// <summary>
        /// Panel sizes are landscape width by height; for the vertical orientation the tests swap
        /// them, so TFT43P gives 272x480.
        /// </summary>
        private static readonly Size[] Panels = { new Size(240, 320), new Size(480, 272), new Size(800, 480) };
        /// <summary>
        /// The index l is cast to TargetLanguages further down, so this order must follow that
        /// enum's order.
        /// </summary>
        private static readonly string[] Languages = { "en", "it", "fr", "de", "ru", "es", "pt", "cz" };

        /// <summary>
        /// BackgroundRect must cover the whole panel. Every property of the group must then be an
        /// Int32Rect or an Int32Rect array; any other type makes the unboxing cast throw. Each rect
        /// checked must be non-empty and lie inside the panel: on a 480x272 panel, X=400 with
        /// Width=100 reaches 500 and fails.
        /// </summary>
        private static void AssertOnPanel(DefaultValuesClass.DefaultValuesGroup group, Size panel, string device)
        {
            Assert.Equal(new System.Windows.Int32Rect(0, 0, panel.Width, panel.Height), group.BackgroundRect);
            foreach (var property in typeof(DefaultValuesClass.DefaultValuesGroup).GetProperties())
            {
                object value = property.GetValue(group, null);
                System.Windows.Int32Rect[] rects = value as System.Windows.Int32Rect[] ?? new[] { (System.Windows.Int32Rect)value };
                // Only TFT70P keeps one lift state rect per state; the other devices use slot 0.
                int count = property.Name == "LiftStateRects" && device != "TFT70P" ? 1 : rects.Length;
                foreach (System.Windows.Int32Rect r in rects.Take(count))
                    Assert.True(r.Width > 0 && r.Height > 0 && r.X >= 0 && r.Y >= 0 && r.X + r.Width <= panel.Width && r.Y + r.Height <= panel.Height,
                                string.Format("{0} {1} {2} off {3}", device, property.Name, r, panel));
            }
        }

        [Fact]
        public void Styles_Place_Every_Field_On_The_Panel_Of_Each_Orientation()
        {
            // LoadStyles appends "styles.xml" to the program folder, which ends with a separator;
            // the folder of the test domain Mono's xunit makes has none, so the file goes there too.
            string stylesPath = AppDomain.CurrentDomain.BaseDirectory + "styles.xml";
            // The flag is true only if the file was absent at the concatenated path, so finally
            // deletes only a copy this test made.
            bool copied = !File.Exists(stylesPath);
            if (copied)
                File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "styles.xml"), stylesPath);
            try
            {
                for (int d = 0; d < Devices.Length; d++)
                {
                    DisplayClassesTests.SetResolution(Devices[d]);
                    DefaultValuesClass values = new DefaultValuesClass();

                    values.LoadStyles(Devices[d]);

                    AssertOnPanel(values.Def0DegStyle0Values, Panels[d], Devices[d]);
                    // The 90-degree styles are checked against the swapped panel, so TFT28P's
                    // 240x320 becomes 320x240.
                    AssertOnPanel(values.Def90DegStyle0Values, new Size(Panels[d].Height, Panels[d].Width), Devices[d]);
                }
            }
            finally
            {
                DisplayClassesTests.SetResolution("TFT70P");
                if (copied)
                    File.Delete(stylesPath);
            }
        }

        [Fact]
        public void Default_Projects_Hold_The_Sections_Loading_Reads()
        {
            // A set is used so that an image named by many projects or languages is opened only
            // once.
            HashSet<string> images = new HashSet<string>();
            try
            {
                for (int d = 0; d < Devices.Length; d++)
                {
                    DisplayClassesTests.SetResolution(Devices[d]);
                    foreach (string orientation in new[] { "h", "v" })
                    {
                        Size panel = orientation == "h" ? Panels[d] : new Size(Panels[d].Height, Panels[d].Width);
                        for (int l = 0; l < Languages.Length; l++)
                        {
                            // For example, d=1, "v" and l=1 give Projects/TFT4.3/default_v_it.ssd.
                            string path = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Projects", Folders[d], string.Format("default_{0}_{1}.ssd", orientation, Languages[l]));
                            StringBuilder content = new StringBuilder(File.ReadAllText(path));

                            NameValueCollection head = ProjectFile.ReadProjectFileSection(content, "[Head]");
                            Assert.Equal("DEFAULT", head["Version"]);
                            Assert.Equal(Signatures[d], head["Signature"]);

                            DisplayOptions options = new DisplayOptions();
                            options.Load(content);
                            // Only the TFT28P files are exempt from the language check.
                            if (Devices[d] != "TFT28P")
                                Assert.Equal((TargetLanguages)l, options.TargetLanguage);
                            DisplayMode mode = new DisplayMode();
                            mode.Load(content);
                            Assert.Equal(orientation == "v" ? StandardRotations._90deg : StandardRotations._0deg, mode.LCDRotation);
                            Assert.Equal("0", ProjectFile.ReadProjectFileSection(content, "[FloorTable]")["FirstFloor"]);

                            // Section names are found by scanning lines; TrimEnd removes the '\r'
                            // of CRLF files so each name matches exactly when it is read back.
                            string[] sections = content.ToString().Split('\n').Select(s => s.TrimEnd('\r')).Where(s => s.StartsWith("[RGB565.")).ToArray();
                            Assert.NotEmpty(sections);
                            foreach (string section in sections)
                            {
                                NameValueCollection values = ProjectFile.ReadProjectFileSection(content, section);
                                // FromLTRB makes Right and Bottom exclusive: Left 0 and Right 240
                                // give Width 240, which fits a 240-wide panel exactly.
                                Rectangle rect = Rectangle.FromLTRB(int.Parse(values["DisplayRect.Left"]), int.Parse(values["DisplayRect.Top"]),
                                                                    int.Parse(values["DisplayRect.Right"]), int.Parse(values["DisplayRect.Bottom"]));
                                Assert.True(new Rectangle(Point.Empty, panel).Contains(rect) && rect.Width > 0 && rect.Height > 0, path + " " + section);
                                // The result is discarded; the parse only makes the test fail when
                                // Used is missing or is not a boolean. The parses below do the
                                // same for the text fields.
                                bool.Parse(values["Used"]);
                                // Only sections that carry a FontStyle are checked for font,
                                // colour, alignment and scrolling.
                                if (values["FontStyle"] != null)
                                {
                                    Assert.NotNull(ProjectFile.MakeFont(values["FontStyle"], values["FontStyleExt"]));
                                    Color.FromArgb(int.Parse(values["FontColor"]));
                                    Enum.Parse(typeof(TextDisplayRect.TextAlignments), values["TextAlign"]);
                                    Enum.Parse(typeof(TextDisplayRect.ScrollingTypes), values["Scrolling"]);
                                }
                                // Image keys name a file of the project's image folder, as LoadProjectImage resolves them.
                                foreach (string key in values.AllKeys.Where(k => values[k].StartsWith("/")))
                                    images.Add(Path.Combine(Path.GetDirectoryName(path), values[key].TrimStart('/')));
                            }
                        }
                    }
                }
            }
            finally
            {
                DisplayClassesTests.SetResolution("TFT70P");
            }

            // A missing file fails the assertion, and an unreadable file makes Image.FromFile
            // throw.
            foreach (string image in images)
            {
                Assert.True(File.Exists(image), image);
                using (System.Drawing.Image bitmap = System.Drawing.Image.FromFile(image))
                    Assert.True(bitmap.Width > 0);
            }
        }
    }
}
