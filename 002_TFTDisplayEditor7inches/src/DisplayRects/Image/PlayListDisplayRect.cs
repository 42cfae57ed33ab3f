using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Text;
using System.IO;
using LordaLia.Drawing.DisplayRects;
using LordaLia.Forms;
using Microsoft.VisualBasic;


namespace TFTDisplayEditor_7_inches.DisplayRects.Image
{
    /// <summary>
    /// The video playlist of a screen: up to ten media files played in turn in a rect of one of the
    /// three video formats. The files are kept in the image slots 0..9 (PlayList); those that .NET can
    /// draw (images) show in the editor, the others (videos) as a plain frame with their name.
    /// </summary>
    public class PlayListDisplayRect : GenericImage
	{

		public enum Formats
		{
			Small,
			Medium,
			Big
		}

		// Width and height of each format, in Formats order (320x240, 480x360, 640x480).
		private static readonly int[,] m_FormatSizes = new int[,] { { 320, 240 }, { 480, 360 }, { 640, 480 } };

		private const int MEDIA_FILES_COUNT = 10;

		// How long each file of the playlist stays on the editor picture while it plays.
		private const int MEDIA_FILE_SHOW_TIME_MS = 3000;

		public PlayListDisplayRect.Formats[] DefaultFormat
		{
			get
			{
				return m_DefaultFormat;
			}
		}

		public PlayListDisplayRect.Formats Format
		{
			set
			{
				m_Format = value;
				this.Width = m_FormatSizes[(int)value, 0];
				this.Height = m_FormatSizes[(int)value, 1];
			}

			get
			{
				return m_Format;
			}
		}

		/// <summary>
		/// The paths of the ten media files; an unused slot holds "".
		/// </summary>
		public string[] PlayList
		{
			get
			{
				return m_Images;
			}
		}

		public int NumMediaFiles
		{
			get
			{
				return ValidImagesCount;
			}
		}

		public bool isEmpty
		{
			get
			{
				return NumMediaFiles == 0;
			}
		}

		public bool IsPlaying
		{
			get
			{
				return m_ShowTimer != null;
			}
		}

		protected PlayListDisplayRect.Formats[] m_DefaultFormat = new PlayListDisplayRect.Formats[2];
		protected string[,] m_DefaultMediaFiles = new string[2, MEDIA_FILES_COUNT];
		private PlayListDisplayRect.Formats m_Format = PlayListDisplayRect.Formats.Small;

		private System.Windows.Forms.Timer m_ShowTimer = null;
		private System.Windows.Forms.PictureBox m_ShowPicture = null;

        public PlayListDisplayRect(bool testForIntersect, bool usedAsDefault, string parentScreenName, string fileSectionPrefix, bool testForProximity,
            PlayListDisplayRect.Formats format
            ) : base(DisplayItem.PlayList,
            IDX.Unused, testForIntersect, fileSectionPrefix, "", "", 0, usedAsDefault, parentScreenName)
		{
			m_Index = -1;
			m_LockedSize = true;

            m_strFileSection = string.Format("[RGB565.{0}PlayList]", m_fileSectionPrefix);
			System.Array.Resize(ref m_strImageDescriptors, MEDIA_FILES_COUNT);
			for (int i = 0; i < MEDIA_FILES_COUNT; i++)
			{
				m_strImageDescriptors[i] = string.Format("ID_{0}PlayList_MediaFile{1}", m_fileSectionPrefix, i);
				m_DefaultMediaFiles[0, i] = "";
				m_DefaultMediaFiles[1, i] = "";
			}

			MaxIdx = MEDIA_FILES_COUNT - 1;
			Format = format;
			m_DefaultFormat[0] = format;
			m_DefaultFormat[1] = format;
			// Pictures of any size fill the rect, as a video does on the device.
			m_ImageAutoSizeMode = ImageResizeModes.StretchAll;

			m_bExportUsed = true;
			m_bExportDisplayRect = true;
			m_bExportIdxs = false;
			// The media files are written by Save under their own keys, as full paths, and are not
			// copied into the project's image folder.
			m_bExportImages = false;
		}

		public string DefaultMediaFile(int forWichOrientation, int index)
		{
			return m_DefaultMediaFiles[forWichOrientation, index];
		}

		public void SetMediaFile(string path, int index)
		{
			base.set_Image((short)index, path);
		}

		#region Playing

		/// <summary>
		/// Shows the playlist on the picture, from the selected file (or the next one that is set),
		/// each file for MEDIA_FILE_SHOW_TIME_MS, until Stop. Called while playing, it restarts from
		/// the selected file.
		/// </summary>
		public void PlaySelectedMediaFile(System.Windows.Forms.PictureBox picture)
		{
			Stop();
			if (isEmpty) return;

			if (SelectedImage < 0 || SelectedImage > MaxIdx) SelectedImage = 0;
			if (m_Images[SelectedImage].Trim() == "") SelectedImage = NextMediaFileIndex(SelectedImage);

			m_ShowPicture = picture;
			ShowSelectedMediaFile();

			m_ShowTimer = new System.Windows.Forms.Timer();
			m_ShowTimer.Interval = MEDIA_FILE_SHOW_TIME_MS;
			m_ShowTimer.Tick += (sender, e) =>
			{
				SelectedImage = NextMediaFileIndex(SelectedImage);
				ShowSelectedMediaFile();
			};
			m_ShowTimer.Start();
		}

		public void Stop()
		{
			if (m_ShowTimer != null)
			{
				m_ShowTimer.Stop();
				m_ShowTimer.Dispose();
				m_ShowTimer = null;
			}
			if (m_ShowPicture != null)
			{
				m_ShowPicture.Invalidate();
				m_ShowPicture = null;
			}
		}

		private short NextMediaFileIndex(short index)
		{
			for (int i = 1; i <= MEDIA_FILES_COUNT; i++)
			{
				short next = (short)((index + i) % MEDIA_FILES_COUNT);
				if (m_Images[next].Trim() != "") return next;
			}
			return index;
		}

		private void ShowSelectedMediaFile()
		{
			if (m_ShowPicture.Image != null)
			{
				using (System.Drawing.Graphics gr = System.Drawing.Graphics.FromImage(m_ShowPicture.Image))
				{
					System.Drawing.Graphics g = gr;
					if (LordaLia.Drawing.DisplayRects.Initialization.EnableMillimiteredRulers)
						g.TranslateTransform(Global.RulerSize, Global.RulerSize);
					g.FillRectangle(System.Drawing.Brushes.Black, ViewRect);
					DrawFor43Inches(ref g, StandardRotations._0deg);
				}
			}
			m_ShowPicture.Invalidate();
		}

        public override void DrawFor43Inches(ref System.Drawing.Graphics gr, StandardRotations rotation, bool forceTranspColorToFirstPixel = false)
        {
            base.DrawFor43Inches(ref gr, rotation, forceTranspColorToFirstPixel);

            // A file that cannot be drawn (a video) shows as a black frame with its name.
            if (SelectedImage >= 0 && SelectedImage <= MaxIdx && m_Images[SelectedImage].Trim() != "" && m_Bitmaps[SelectedImage] == null)
            {
                gr.FillRectangle(System.Drawing.Brushes.Black, ViewRect);
                gr.DrawRectangle(System.Drawing.Pens.Gray, ViewLeft, ViewTop, ViewWidth - 1, ViewHeight - 1);
                using (System.Drawing.StringFormat sf = new System.Drawing.StringFormat())
                {
                    sf.Alignment = System.Drawing.StringAlignment.Center;
                    sf.LineAlignment = System.Drawing.StringAlignment.Center;
                    gr.DrawString(Path.GetFileName(m_Images[SelectedImage]), System.Drawing.SystemFonts.DefaultFont, System.Drawing.Brushes.White, ViewRect, sf);
                }
            }
        }

		#endregion

        public override void Save(ref System.IO.TextWriter f, string strPath = "", bool bForceBmpExt = false, bool bForcePngExt = false, bool bRemoveDuplicateNames = false)
		{
			// As for the clock, these lines exist only during base.Save.
			m_AdditionalEsportableInfo = new Collection();
			m_AdditionalEsportableInfo.Add("Format=" + m_Format, null, null, null);
			for (int i = 0; i < MEDIA_FILES_COUNT; i++)
			{
				if (m_Images[i].Trim() != "")
					m_AdditionalEsportableInfo.Add(string.Format("{0}={1}", m_strImageDescriptors[i], m_Images[i].Replace('\\', '/')), null, null, null);
			}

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
            // As for the clock, a missing section leaves the playlist unused.
            if (res == null)
            {
                Used = false;
                if (m_WrappingDisplayParameter is TargetDisplayParameter)
                    (m_WrappingDisplayParameter as TargetDisplayParameter).BaseParameter.Value = "{REFRESH}";
                return;
            }

            base.Load(fileContent, strPath);

			Formats format = Formats.Small;
			string value;
			if (res.TryGetValue("Format", out value))
			{
				try { format = (Formats)Enum.Parse(typeof(Formats), value); } catch { format = Formats.Small; }
			}
			this.Format = format;

			for (int i = 0; i < MEDIA_FILES_COUNT; i++)
			{
				SetMediaFile(res.TryGetValue(m_strImageDescriptors[i], out value) ? value : "", i);
			}
			SelectedImage = 0;

            res.Clear();
		}

		public override NameValueCollection LoadDefaultValues(StringBuilder defaultPrjContent, int forWichOrientation)
		{
            NameValueCollection res = base.LoadDefaultValues(defaultPrjContent, forWichOrientation);
            if (res != null)
            {
                if (res["Format"] != null)
                {
                    try { m_DefaultFormat[forWichOrientation] = (Formats)Enum.Parse(typeof(Formats), res["Format"]); } catch { m_DefaultFormat[forWichOrientation] = Formats.Small; }
                }
                for (int i = 0; i < MEDIA_FILES_COUNT; i++)
                {
                    m_DefaultMediaFiles[forWichOrientation, i] = res[m_strImageDescriptors[i]] != null ? res[m_strImageDescriptors[i]] : "";
                }

                res.Clear();
            }

            // Defaults are kept in the arrays above, as the clock does.
            return null;
        }

		/// <summary>
		/// Copies the media files of the playlist into strPath (the videoN folder of the export) and
		/// keeps their names for WriteConfig. A file that cannot be copied is logged and written as
		/// "?".
		/// </summary>
		public void ExportPlayList(string strPath, ITextLogger logger)
		{
			for (int i = 0; i < MEDIA_FILES_COUNT; i++)
			{
				m_ExportedImagesNames[i] = "";
				if (m_Images[i].Trim() == "") continue;

				string name = Path.GetFileName(m_Images[i]);
				try
				{
					File.Copy(m_Images[i], Path.Combine(strPath, name), true);
					m_ExportedImagesNames[i] = name;
					logger.Log(string.Format("\tMediaFile{0} = \"{1}\"\r", i + 1, m_Images[i].Replace('/', '\\')));
				}
				catch (Exception ex)
				{
					logger.Log(string.Format("\t << ERROR >> MediaFile{0} = \"{1}\": {2}\r", i + 1, m_Images[i].Replace('/', '\\'), ex.Message));
				}
			}
		}

		/// <summary>
		/// The media files are not pictures of the sys folder: ExportPlayList copies them. Only the
		/// size written by WriteConfig is set here.
		/// </summary>
		public override void ExportBitmaps(string strPath, LordaLia.Drawing.DisplayRects.StandardRotations rotation, 
            double scale_x, double scale_y, ITextLogger logger, 
            bool HoldAlphaChannel,
            bool ForceMagentaAsTransparentColor, bool Force32bpp, bool StretchToViewRect = false, bool ForceSavePng = false, bool unrotate = false, bool removeDuplicatedNames = false, bool saveAlsoOriginal = false, bool forceOriginalSize = false, bool Force16bpp = false, bool panColorToPreviewArea = false, ushort panningColor = 0)
		{
			m_ResampledWidth = m_DisplayRect.Width;
			m_ResampledHeight = m_DisplayRect.Height;
		}

        /// <summary>
        /// Writes the exported media files one after the other (keys 0..NumMediaFiles-1).
        /// </summary>
        public override void WriteConfig(ref System.IO.TextWriter f, string strRelativePath)
		{
			f.WriteLine(m_strFileSection);
			f.WriteLine(string.Format("Used={0}", this.Used));
			this.WriteConfigRect(f);
			f.WriteLine(string.Format("Format={0}", m_Format));
			f.WriteLine(string.Format("NumMediaFiles={0}", NumMediaFiles));
			int k = 0;
			for (int i = 0; i < MEDIA_FILES_COUNT; i++)
			{
				if (m_Images[i].Trim() == "") continue;
				if (m_ExportedImagesNames[i] != "")
					f.WriteLine(string.Format("{0}={1}{2}", m_strImageDescriptors[k], strRelativePath.Replace('/', '\\'), m_ExportedImagesNames[i]));
				else
					f.WriteLine(string.Format("{0}=?", m_strImageDescriptors[k]));
				k++;
			}
			f.WriteLine("");
		}

        public override DisplayRect DeepCopy()
        {
            PlayListDisplayRect copy = new PlayListDisplayRect(false, base.get_UsedAsDefault(Global.IsDisplayVertical ? 1 : 0), "", "", true, this.Format)
            {
                DisplayRect = new System.Drawing.Rectangle(m_DisplayRect.Left, m_DisplayRect.Top, m_DisplayRect.Width, m_DisplayRect.Height),
                Used = this.Used
            };
            for (int i = 0; i < MEDIA_FILES_COUNT; i++)
                copy.SetMediaFile(m_Images[i], i);
            return copy;
        }
    }




}
