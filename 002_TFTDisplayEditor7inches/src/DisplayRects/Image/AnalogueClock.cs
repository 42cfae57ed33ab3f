/*
 * Models an analogue clock item backed by two images: slot 0 holds the small 150x150 face and slot
 * 1 the big 200x200 face. Setting StyleName points both slots at a style folder, and setting
 * Format resizes the rectangle and selects the matching slot through SynchImage. Load reads Style
 * and Format from the project section, may seed a custom style folder, and then reapplies both.
 * Save, WriteConfig and ExportBitmaps all follow the current Format. While animation is enabled,
 * each draw overlays hour and minute hands taken from the system clock.
 */
using System;
using System.Collections.Specialized;
using System.Linq;
using System.Text;
using System.Windows.Controls;
using System.Windows.Shapes;
using System.Windows;
using System.Windows.Media;
using System.IO;
using LordaLia.Drawing.DisplayRects;
using LordaLia;
using LordaLia.Forms;
using Microsoft.VisualBasic;


namespace TFTDisplayEditor_7_inches.DisplayRects.Image
{
    public class AnalogueClock : GenericImage
	{

		/// <summary>
		/// The order matters: SynchImage, ExportBitmaps and WriteConfig map Small to image index 0
		/// and Big to index 1, and ExportBitmaps tests (int)Format == 0.
		/// </summary>
		public enum Formats
		{
			Small,
			Big
		}
		
		public string StyleName
		{
			set
			{
				m_StyleName = value;
				string dirPath = null;
				// The comparison is case-sensitive, so only these exact spellings use the default
				// folder. For example, "Red" gives "<default path>red\small.png", while "red"
				// resolves under the custom path.
				if (m_StyleName == "Black" || m_StyleName == "Red" || m_StyleName == "Roman")
				{
					dirPath = Global.DefaultAnalogueClockPath;
				}
				else
				{
					dirPath = Global.CustomAnalogueClockPath;
				}
				base.set_Image((short)0, string.Format("{0}{1}\\small.png", dirPath, m_StyleName.ToLower()));
				base.set_Image((short)1, string.Format("{0}{1}\\big.png", dirPath, m_StyleName.ToLower()));

				// Runs after both paths are set, so the selected slot and size match the current
				// Format.
				SynchImage();
			}

			get
			{
				return m_StyleName;
			}

		}
		
		public AnalogueClock.Formats[] DefaultFormat
		{
			get
			{
				return m_DefaultFormat;
			}
		}
		
		public string[] DefaultStyle
        {
			get
			{
				return m_DefaultStyle;
			}
        }

		public AnalogueClock.Formats Format
		{
			set
			{
				m_Format = value;
				SynchImage();
			}

			get
			{
				return m_Format;
			}
		}
		
		private string m_StyleName = "Black";

		/// <summary>
		/// Both arrays are indexed by the orientation passed to LoadDefaultValues, so they hold one
		/// entry each for orientation 0 and 1.
		/// </summary>
		protected AnalogueClock.Formats[] m_DefaultFormat = new AnalogueClock.Formats[2];
		protected string[] m_DefaultStyle = new string[2];
		private AnalogueClock.Formats m_Format = AnalogueClock.Formats.Big;

        public AnalogueClock(bool testForIntersect, bool usedAsDefault, string parentScreenName, string fileSectionPrefix, bool testForProximity,
            string styleName,
            AnalogueClock.Formats format
            ) : base(DisplayItem.AnalogueClock,
            IDX.Unused, testForIntersect, fileSectionPrefix, "", "", 0, usedAsDefault, parentScreenName)
		{
			m_Index = -1;
			m_LockedSize = true;

            m_strFileSection = string.Format("[RGB565.{0}AnalogClock]", m_fileSectionPrefix);
			// One descriptor per slot, small then big.
			System.Array.Resize(ref m_strImageDescriptors, 2);
			m_strImageDescriptors[0] = string.Format("ID_{0}AnalogClock_Image0", m_fileSectionPrefix);
			m_strImageDescriptors[1] = string.Format("ID_{0}AnalogClock_Image1", m_fileSectionPrefix);

			MaxIdx = 1;
            // Order matters: the style setter's SynchImage runs with the default Big format first,
            // and the Format setter then resizes for the requested format.
            StyleName = styleName;
            Format = format;
		
			m_bExportUsed = true;
			m_bExportDisplayRect = true;
			m_bExportIdxs = false;
			m_bExportImages = true;
		}

        private bool m_IsAnimationActive = false;
        /// <summary>
        /// Keeps the Graphics from the last DrawFor43Inches call, so MoveNextFrame can redraw
        /// without a caller supplying one.
        /// </summary>
        private System.Drawing.Graphics m_LastUsedGraphics = null;
        public void EnableAnimation(bool isActive)
        {
            m_IsAnimationActive = isActive;
        }
        public void MoveNextFrame()
        {
            // Nothing happens until animation is enabled and at least one draw has stored a
            // Graphics. The redraw always uses 0deg rotation.
            if (!m_IsAnimationActive) return;
            if (m_LastUsedGraphics == null) return;
            DrawFor43Inches(ref m_LastUsedGraphics, StandardRotations._0deg);
        }

        public override void DrawFor43Inches(ref System.Drawing.Graphics gr, StandardRotations rotation, bool forceTranspColorToFirstPixel = false)
        {
            // The base draws the face image first and the hands are drawn over it.
            base.DrawFor43Inches(ref gr, rotation, false);
            m_LastUsedGraphics = gr;

            if (m_IsAnimationActive)
            {
                System.DateTime now = System.DateTime.Now;

                // Centre of the item's rectangle, where both hands start.
                float x = Left + Width * 0.5f;
                float y = Top + Height * 0.5f;

                System.Drawing.Pen pen = new System.Drawing.Pen(System.Drawing.Brushes.Black, 1.5f);

                // 360 / 60 = 6  | 360 /12 = 30

                double radius = Width * 0.36;
                // 6 degrees per minute. Screen angle 0 points right and y grows downward, so
                // subtracting 15 minutes puts minute 0 straight up. At minute 30 the angle is 90
                // degrees, which gives (0, radius), straight down. The hand is 0.36 of the width,
                // so 72 px on the 200 px face.
                double angle = (6.0 * (Math.PI / 180.0)) * (now.Minute - 15);
                double rx_1 = (radius * Math.Cos(angle));
                double ry_1 = (radius * Math.Sin(angle));

                radius = Width * 0.25;
                // 30 degrees per hour, shifted 3 hours so 12 points up, plus 0.5 degrees per
                // minute. At 3:30 this gives 0 + 15 degrees, just below the 3. Hours 13 to 23 land
                // on the same points as 1 to 11 because the angle wraps every 360 degrees.
                angle = (30.0 * (Math.PI / 180.0)) * (now.Hour - 3) + (0.5 * (Math.PI / 180.0)) * now.Minute;
                double hx = (radius * Math.Cos(angle));
                double hy = (radius * Math.Sin(angle));

                float xx = (float)(x + rx_1); float yy = (float)(y + ry_1);
                gr.DrawLine(pen, x, y, xx, yy);

                xx = (float)(x + hx); yy = (float)(y + hy);
                gr.DrawLine(pen, x, y, xx, yy);
            }

        }

        public override void Save(ref System.IO.TextWriter f, string strPath = "", bool bForceBmpExt = false, bool bForcePngExt = false, bool bRemoveDuplicateNames = false)
		{
			// Base.Save writes these extra lines. Format is written by its enum name, "Big" or
			// "Small", which Load parses back. The collection is cleared and nulled afterwards, so
			// the entries exist only during this call.
			m_AdditionalEsportableInfo = new Collection();
			m_AdditionalEsportableInfo.Add("Style=" + m_StyleName, null, null, null);
			m_AdditionalEsportableInfo.Add("Format=" + m_Format, null, null, null);
			
			base.Save(ref f, strPath, bForceBmpExt, bForcePngExt, bRemoveDuplicateNames);
			if (m_AdditionalEsportableInfo != null)
			{
				m_AdditionalEsportableInfo.Clear();
			}
			m_AdditionalEsportableInfo = null;
		}
		
		public override void Load(StringBuilder fileContent, string strPath = "")
		{
            var res = Global.ReadProjectFileSection(fileContent, m_strFileSection);
            // A missing section marks the clock unused, sets the wrapping parameter to "{REFRESH}"
            // and skips the base load.
            if (res == null)
            {
                Used = false;
                (m_WrappingDisplayParameter as TFTDisplayEditor_7_inches.TargetDisplayParameter).BaseParameter.Value = "{REFRESH}";
                return;
            }
            string clockStyle = "";
			try
			{
                // If reading Style throws, the style falls back to "black".
                clockStyle = res["Style"];
			}
			catch
			{
				clockStyle = "black";
			}
			Formats clockFormat = Formats.Big;
			try
			{
                // Enum.Parse throws on null or unknown text and is case-sensitive by default, so
                // "big" falls back to Big. Numeric text such as "0" parses to Small.
                clockFormat = (Formats)Enum.Parse(typeof(Formats), res["Format"]);
			}
			catch
			{
				clockFormat = Formats.Big;
			}

            // Runs before the folder step, which copies from m_Images[0] and m_Images[1].
            base.Load(fileContent, strPath);

            // A style folder is created only for a name absent from the default list, compared in
            // lowercase, and only if it passes IsPlainFolderName. An existing folder is left
            // untouched, and any failure while creating or copying is swallowed.
            if (!Global.DefaultAnalogClockStyleNames.Contains(clockStyle.ToLower()) && IsPlainFolderName(clockStyle))
			{
				string ccstp = string.Format("{0}{1}", Global.CustomAnalogueClockPath, clockStyle.ToLower());

                if (!System.IO.Directory.Exists(ccstp))
				{
					try
					{
						System.IO.Directory.CreateDirectory(ccstp);
						System.IO.File.Copy(m_Images[0], string.Format("{0}\\small.png", ccstp));
						System.IO.File.Copy(m_Images[1], string.Format("{0}\\big.png", ccstp));
					}
					catch
					{ }
				}
			}

			try
			{
				// If applying the style throws, the code falls back to "black". That lowercase
				// name resolves under the custom path.
				StyleName = clockStyle;
			}
			catch
			{
				StyleName = "black";
            }
			try
			{
				this.Format = clockFormat;

			}
			catch
			{
                this.Format = AnalogueClock.Formats.Big;
            }

			try
			{
				SynchImage();
			}
			catch
			{ }

            res.Clear();

		}


		private static bool IsPlainFolderName(string name)
		{
			// Rejects blank names and "." or ".." even when padded, such as " .. ". The
			// invalid-character test runs on the untrimmed name and, on Windows, includes both
			// slashes, so the name cannot point outside the custom folder.
			if (string.IsNullOrWhiteSpace(name)) return false;
			string trimmed = name.Trim();
			if (trimmed == "." || trimmed == "..") return false;
			return name.IndexOfAny(System.IO.Path.GetInvalidFileNameChars()) < 0;
		}

		private void SynchImage()
		{
			// Small only resizes and selects slot 0; its position is not adjusted.
			if (this.Format == Formats.Small)
			{
				this.Width = 150;
				this.Height = 150;
				this.SelectedImage = (short)0;
				return;
			}

            // While a project is loading the position is left as read. Otherwise the item is
            // pulled back so the 200 px face fits. With a 800 px wide display and Left 700, 700 +
            // 200 >= 800, so Left becomes 700 - (200 - 100) = 600.
            if (!Global.AppMainWindow.IsLoadingProject)
            {
                if (this.Left + 200 >= Global.TargetDisplayResolution.Width) this.Left -= (200 - (Global.TargetDisplayResolution.Width - this.Left));
                if (this.Top + 200 >= Global.TargetDisplayResolution.Height) this.Top -= (200 - (Global.TargetDisplayResolution.Height - this.Top));
            }

			this.Width = 200;
			this.Height = 200;			
			this.SelectedImage = (short)1;
		}

		public override NameValueCollection LoadDefaultValues(StringBuilder defaultPrjContent, int forWichOrientation)
		{
            // Defaults are first reset to Big and Black for this orientation, then overridden only
            // by keys present in res. The method returns null in every case, not the base result.
            NameValueCollection res = base.LoadDefaultValues(defaultPrjContent, forWichOrientation);
            this.m_DefaultFormat[forWichOrientation] = Formats.Big;
            this.m_DefaultStyle[forWichOrientation] = "Black";
            if (res != null)
            {
                Formats defaultFormat = Formats.Big;
                string defaultStyle = "Black";

                if (res["Format"] != null)
                {
                    try { defaultFormat = (Formats)Enum.Parse(typeof(Formats), res["Format"]); } catch { defaultFormat = Formats.Big; }
                    this.m_DefaultFormat[forWichOrientation] = defaultFormat;
                }
                if (res["Style"] != null)
                {
                    try { defaultStyle = res["Style"]; } catch { defaultStyle = "Black"; }
                    this.m_DefaultStyle[forWichOrientation] = defaultStyle;
                }

                res.Clear();
            }

            return null;
        }


		public override void ExportBitmaps(string strPath, LordaLia.Drawing.DisplayRects.StandardRotations rotation, 
            double scale_x, double scale_y, ITextLogger logger, 
            bool HoldAlphaChannel,
            bool ForceMagentaAsTransparentColor, bool Force32bpp, bool StretchToViewRect = false, bool ForceSavePng = false, bool unrotate = false, bool removeDuplicatedNames = false, bool saveAlsoOriginal = false, bool forceOriginalSize = false, bool Force16bpp = false, bool panColorToPreviewArea = false, ushort panningColor = 0)
		{


            base.ExportBitmaps(strPath, rotation, scale_x, scale_y, logger, HoldAlphaChannel, ForceMagentaAsTransparentColor, Force32bpp, StretchToViewRect, ForceSavePng, unrotate, removeDuplicatedNames, saveAlsoOriginal, forceOriginalSize, Force16bpp, panColorToPreviewArea, panningColor);

			int OW, OH;

			// The resampled size starts from the display rectangle. With forceOriginalSize it uses
			// the active slot's bitmap size instead, or 150 or 200 when that bitmap is null.
			OW = m_DisplayRect.Width;
            OH = m_DisplayRect.Height;


            int usedIdx = (int)Format == 0 ? 0 : 1;
            if (forceOriginalSize == true)
            {
                OW = m_Bitmaps[usedIdx] != null ? m_Bitmaps[usedIdx].Width : (int)Format == 0 ? 150 : 200;
                OH = m_Bitmaps[usedIdx] != null ? m_Bitmaps[usedIdx].Height : (int)Format == 0 ? 150 : 200;
            }


            m_ResampledWidth = OW;
            m_ResampledHeight = OH;
            // An axis whose scale is NaN keeps its size; otherwise the size is rounded up. For
            // example, 150 * 0.333 = 49.95 becomes 50.
            if (!double.IsNaN(scale_x) || !double.IsNaN(scale_y))
            {
                double fscale_x = double.IsNaN(scale_x) ? OW : (double)System.Math.Ceiling(scale_x * (double)OW);
                double fscale_y = double.IsNaN(scale_y) ? OH : (double)System.Math.Ceiling(scale_y * (double)OH);
                m_ResampledWidth = (int)fscale_x;
                m_ResampledHeight = (int)fscale_y;
            }
        }

        public override void WriteConfig(ref System.IO.TextWriter f, string strRelativePath)
		{
			f.WriteLine(m_strFileSection);
			f.WriteLine(string.Format("Used={0}", this.Used));			
			this.WriteConfigRect(f);
			// Only the active format's slot is written: transparent colour, bpp and image path.
			// The image key has no index suffix, and "?" marks a slot with no exported name.
			short idx = 0;
            if (this.Format == Formats.Big) idx = 1;
			f.WriteLine(string.Format("TransparentColor={0}", base.get_TransparentColor(idx)));
			f.WriteLine(string.Format("BitmapsBpp={0}", base.get_ExportedBmpBpp(idx)));
            if (m_ExportedImagesNames[idx] != "")
                f.WriteLine(string.Format("{0}={1}{2}", string.Format("ID_{0}AnalogClock_Image", m_fileSectionPrefix), strRelativePath.Replace('/', '\\'), m_ExportedImagesNames[idx].Replace('/', '\\')));
            else
                f.WriteLine(string.Format("{0}=?", string.Format("ID_{0}AnalogClock_Image", m_fileSectionPrefix)));
			f.WriteLine("");
		}

        public override DisplayRect DeepCopy()
        {
            // The object initializer runs after the constructor, so the copied rectangle replaces
            // any size or position SynchImage set. UsedAsDefault is read for the current display
            // orientation, and the parent screen and prefix are left empty.
            return new AnalogueClock(false, base.get_UsedAsDefault(Global.IsDisplayVertical ? 1 : 0), "", "", true, this.StyleName, this.Format)
            {
                DisplayRect = new System.Drawing.Rectangle(m_DisplayRect.Left, m_DisplayRect.Top, m_DisplayRect.Width, m_DisplayRect.Height),
                Used = this.Used
            };
        }
    }




}
