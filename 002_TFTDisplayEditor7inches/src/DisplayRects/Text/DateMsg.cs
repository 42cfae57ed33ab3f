using Microsoft.VisualBasic;
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using System.Text;
using System.Drawing;
using System.IO;
using System.Drawing.Imaging;
using System.Windows.Forms;
using System.Windows;


using LordaLia.Forms;

using LordaLia.Drawing.DisplayRects;
using LordaLia.Drawing.DisplayRects.Utilities;
using TFTDisplayEditor_7_inches;
using TFTDisplayEditor_7_inches.Properties;

namespace TFTDisplayEditor_7_inches.DisplayRects.Text
{
	/// <summary>
	/// Date field of a screen layout. It keeps seven weekday names and twelve month names, a style
	/// number 0 to 7 and a European or US order flag, and rebuilds preview text 0 whenever a
	/// setting that affects the text changes.
	/// </summary>
	public class DateMsg : GenericText
	{
		private short m_DateStyle;
		private bool m_SplitOn2Rows;
		private bool m_UseAngloSaxonFormat;

		/// <summary>
		/// Index 0 is Sunday, matching DayOfWeek; SampleDate fills m_PreviewWeekdayIndex from it.
		/// BuildPreviewText indexes this array directly, so an index outside 0..6 throws inside its
		/// try block and yields a shorter or empty text.
		/// </summary>
		private string[] m_pWeekdayStrings = new string[7];
		/// <summary>
		/// Index 0 is January; SampleDate sets m_PreviewMonthIndex to Month - 1, so August gives 7.
		/// </summary>
		private string[] m_pMonthStrings = new string[12];

		// default items
		protected short[] m_DefaultDateStyle = new short[2];
		/// <summary>
		/// Each default array holds one entry per orientation, indexed by forWichOrientation: 0 for
		/// horizontal, 1 for the other orientation.
		/// </summary>
		protected bool[] m_DefaultUseAngloSaxonFormat = new bool[2];
		protected bool[] m_DefaultSplitOn2Rows = new bool[2];
		// weekdays & months as loaded from default file
		protected string[] m_DefaultWeekdayTextsH;
		protected string[] m_DefaultWeekdayTextsV;
		protected string[] m_DefaultMonthTextsH;
		protected string[] m_DefaultMonthTextsV;

		// for preview text
		private int m_PreviewWeekdayIndex;
		private int m_PreviewMonthIndex;

		//for preview text
		private DateTime m_SampleDate;







		public short DateStyle
		{
			get
			{
				return m_DateStyle;
			}
			set
			{
				m_DateStyle = value;
				BuildPreviewText();
			}
		}


		//splitOn2Rows
		public bool SplitOn2Rows
		{
			get
			{
				return m_SplitOn2Rows;
			}
			set
			{
				m_SplitOn2Rows = value;
				BuildPreviewText();
			}
		}

		//weekday & months
		public string get_WeekdayStrings(int Index)
		{
			return m_pWeekdayStrings[Index];
		}

		public void set_WeekdayStrings(int Index, string value)
		{
			m_pWeekdayStrings[Index] = value;
		}

		public string get_MonthStrings(int Index)
		{
			return m_pMonthStrings[Index];
		}
		public void set_MonthStrings(int Index, string value)
		{
			m_pMonthStrings[Index] = value;
		}

		// bool: use anglo saxon date format
		public bool UseAngloSaxonFormat
		{
			get
			{
				return m_UseAngloSaxonFormat;
			}
			set
			{
				m_UseAngloSaxonFormat = value;
				BuildPreviewText();
			}
		}



		// default values: DateStyle,UseAngloSaxonFormat,SplitOn2Rows, Weekday Txt, Month Txt
		public short[] DefaultDateStyle
		{
			get
			{
				return m_DefaultDateStyle;
			}
		}
		public bool[] DefaultUseAngloSaxonFormat
		{
			get
			{
				return m_DefaultUseAngloSaxonFormat;
			}
		}
		public bool[] DefaultSplitOn2Rows
		{
			get
			{
				return m_DefaultSplitOn2Rows;
			}
		}
		/// <summary>
		/// Any orientation other than 0 reads the second set of texts. The index is not
		/// range-checked.
		/// </summary>
		public string DefaultWeekdayText(int forWichOrientation, int index)
		{
			if (forWichOrientation == 0)
			{
				if (m_DefaultWeekdayTextsH == null)
					return Global.DEFAULT_WEEKDAYS_KEYS[index];
				return m_DefaultWeekdayTextsH[index];
			}
			else
			{
				if (m_DefaultWeekdayTextsV == null)
					return Global.DEFAULT_WEEKDAYS_KEYS[index];
				return m_DefaultWeekdayTextsV[index];
			}
		}
		public string DefaultMonthText(int forWichOrientation, int index)
		{
			if (forWichOrientation == 0)
			{
				if (m_DefaultMonthTextsH == null)
					return Global.DEFAULT_MONTHS_KEYS[index];
				return m_DefaultMonthTextsH[index];
			}
			else
			{
				if (m_DefaultMonthTextsV == null)
					return Global.DEFAULT_MONTHS_KEYS[index];
				return m_DefaultMonthTextsV[index];

			}
		}


		// for preview text
		public int PreviewWeekdayIndex
		{
			get
			{
				return m_PreviewWeekdayIndex;
			}
			set
			{
				m_PreviewWeekdayIndex = value;
				BuildPreviewText();
			}
		}

		public int PreviewMonthIndex
		{
			get
			{
				return m_PreviewMonthIndex;
			}
			set
			{
				m_PreviewMonthIndex = value;
				BuildPreviewText();
			}
		}

		//	sample date
		public DateTime SampleDate
		{
			get
			{
				return m_SampleDate;
			}
			set
			{
				m_SampleDate = value;
				// The two preview indexes are set straight into the fields, not through their
				// properties, so the preview text is built only once, at the end.
				m_PreviewWeekdayIndex = (int)value.DayOfWeek;
				m_PreviewMonthIndex = value.Month - 1;
				BuildPreviewText();
			}
		}



		/// <summary>
		/// The base receives a section name and prefix, but they are rebuilt here with
		/// fileSectionPrefix; the base's own prefix "ID_DateMsg_" takes no account of
		/// fileSectionPrefix.
		/// </summary>
		public DateMsg(DisplayItem itemName, IDX associatedRowIndex, bool testForIntersect, bool usedAsDefault, string parentScreenName, string fileSectionPrefix)
			: base(itemName, associatedRowIndex, testForIntersect, string.Format("[RGB565.{0}DateMsg]", fileSectionPrefix), "JanuaryText", "ID_DateMsg_", -1, usedAsDefault, parentScreenName)
		{

			m_ItemName = itemName;

			m_AssociatedRowIndex = (int)associatedRowIndex;

			m_strFileSection = string.Format("[RGB565.{0}DateMsg]", fileSectionPrefix);

			m_Prefix = string.Format("ID_{0}DateMsg_", fileSectionPrefix);

			// the following line MUST be here: we need to extend array capacity to 12
			Array.Resize(ref m_strImageDescriptors, 12);

			// all other data is added here


			m_strImageDescriptors[0] = "JanuaryText";
			// Descriptor i names month i, in the same order as m_pMonthStrings.
			m_strImageDescriptors[1] = "FebruaryText";
			m_strImageDescriptors[2] = "MarchText";
			m_strImageDescriptors[3] = "AprilText";
			m_strImageDescriptors[4] = "MayText";
			m_strImageDescriptors[5] = "JuneText";
			m_strImageDescriptors[6] = "JulyText";
			m_strImageDescriptors[7] = "AugustText";
			m_strImageDescriptors[8] = "SeptemberText";
			m_strImageDescriptors[9] = "OctoberText";
			m_strImageDescriptors[10] = "NovemberText";
			m_strImageDescriptors[11] = "DecemberText";



			m_bExportUsed = true;
			m_bExportDisplayRect = true;
			m_bExportPreviewText = false;

			// Setting this through the property also builds the first preview text. At this point
			// the sample date is still DateTime's default value and the name arrays hold nulls.
			UseAngloSaxonFormat = false;


		}




		/// <summary>
		/// Measures the size of this text in particular orientation required to print the data structure defined in the specific implementation
		/// </summary>
		/// <param name="gr">A Graphics object onto which the object should be measured</param>
		/// <param name="rotation">StandardRotations enum value specifying the rotation of the graphics coordinate system</param>
		/// <returns>A System.Drawing.Size object containing the required dimensions of the text to be printed</returns>
		/// <remarks>
		/// It is assumed that the graphics rotation is set to StandardRotations value before measuring is done.
		/// This method is an analog of System.Windows.Forms.AutosizeMode enum and System.Windows.Forms.Control.GetPreferredSize method
		/// </remarks>
		public override System.Drawing.Size MeasureFor43Inches(ref Graphics gr, StandardRotations rotation)
		{


			// get a Font representation of this text field
			Font font = new Font(this.FontStyle.FontFamily, this.FontStyle.Size * Global.ViewZoom, this.FontStyle.Style, this.FontStyle.Unit);

			// build the Text element taking into account the font and the SplitOn2Rows property
			string txt = "";
			float PaddingLeft = 0;
			float PaddingRight = 0;

			// The measurement starts from January (month 0) and weekday 0. The loop below keeps
			// the widest text over every month that has a name and every weekday, so the field is
			// sized for its longest month and weekday and not just the previewed ones.
			txt = BuildPreviewText(m_DateStyle, 0, 0);
			// find the month with the maximum HORIZONTAL LENGTH
			string tmpTxt = txt;
			if (m_pMonthStrings.Length > 1)
			{
				SizeF sizeMax = LordaLia.Drawing.DisplayRects.Utilities.Utilities.MeasureString(gr, txt, font, ref PaddingLeft, ref PaddingRight);
				// Months with a null or empty name are skipped, since measuring them would only
				// give a text without a month.
				for (var i = 0; i < m_pMonthStrings.Length; i++)
				{
					if (m_pMonthStrings[i] != null && m_pMonthStrings[i].Length > 0)
					{
						for (var w = 0; w < m_pWeekdayStrings.Length; w++)
						{
							tmpTxt = BuildPreviewText(m_DateStyle, i, w);
							SizeF sizeTmp = LordaLia.Drawing.DisplayRects.Utilities.Utilities.MeasureString(gr, tmpTxt, font, ref PaddingLeft, ref PaddingRight);
							if (sizeTmp.Width > sizeMax.Width)
							{
								txt = tmpTxt;
								sizeMax = sizeTmp;
							}
						}
					}
				}
			}


			// Measured paddings are reset here so that the values left over from the search loop
			// do not affect the final measurement.
			if (txt == null) txt = "";

			// measure the element through the graphics object
			PaddingLeft = 0;
			PaddingRight = 0;
			SizeF sizeF = LordaLia.Drawing.DisplayRects.Utilities.Utilities.MeasureString(gr, txt, font, ref PaddingLeft, ref PaddingRight);

			var totalCharHeight = font.FontFamily.GetEmHeight(font.Style);

			var cellAscent = font.FontFamily.GetCellAscent(font.Style);

			var cellDescent = font.FontFamily.GetCellDescent(font.Style);

			// The row height comes from font metrics (ascent plus descent, scaled to the font
			// size), not from the measured string. For example, with ascent 1854, descent 434, em
			// height 2048 and size 20, it is 2288 × 20 / 2048 ≈ 22.3.
			var RowHeight = (cellAscent + cellDescent) * font.Size / totalCharHeight;



			// trick to be able to measure a multiline text (SizeF is normally a single line visualization only)
			List<string> StringArray = new List<string>();
			// Only style 7 with SplitOn2Rows produces a "\r\n" break. Splitting on '\r' and
			// trimming '\n' from each piece gives one entry per row; the width becomes the widest
			// row and the height becomes the row count times the row height.
			string[] words = txt.Split('\r');
			float TotalHeight = RowHeight;
			float StringWidth = 0;
			List<SizeF> SizeFarray = new List<SizeF>();
			int counter = 0;

			if (words.Length > 1)
			{
				float wordPaddingLeft = 0;
				float wordPaddingRight = 0;
				foreach (string word in words)
				{
					StringArray.Add(word.Trim('\n'));
					SizeF stringF = new SizeF(0, 0);
					if (word.Trim('\n').Length > 0)
						stringF = LordaLia.Drawing.DisplayRects.Utilities.Utilities.MeasureString(gr, word.Trim('\n'), font, ref wordPaddingLeft, ref wordPaddingRight);
					SizeFarray.Add(stringF);
					if (SizeFarray[counter].Width > StringWidth)
						StringWidth = (SizeFarray[counter] as SizeF?).Value.Width;
					counter += 1;
				}
				// special: tweak the width
				sizeF.Width = StringWidth;
				sizeF.Height = RowHeight;
				TotalHeight = RowHeight * counter;
			}

			font.Dispose();

			// handle overflowing sizes
			if (sizeF.Width > LimitRight - LimitLeft)
				sizeF.Width = LimitRight - LimitLeft;

			if (TotalHeight > LimitBottom - LimitTop)
				TotalHeight = LimitBottom - LimitTop;




			// return the measured Width and Height
			return new System.Drawing.Size((int)Math.Ceiling(sizeF.Width), (int)Math.Ceiling(TotalHeight));
		}





		/// <summary>
		/// Returns a deep copy of this object
		/// </summary>
		/// <returns>A DisplayRect object containing a copy of all the information contained in this object</returns>
		public override DisplayRect DeepCopy()
		{
			// The copy gets empty prefixes, so its file section and key prefix are those of the
			// plain "DateMsg" section, whatever this object's prefix was.
			DateMsg aux = new DateMsg(ItemName, (IDX)AssociatedRowIndex, false, this.get_UsedAsDefault((int)(Global.IsDisplayVertical ? DisplayOrientations.Vertical : DisplayOrientations.Horizontal)), "", "");

			aux.DisplayRect = new Rectangle(m_DisplayRect.Left, m_DisplayRect.Top, m_DisplayRect.Width, m_DisplayRect.Height);
			aux.Used = Used;
			aux.FontStyle = new Font(FontStyle, FontStyle.Style);
			aux.FontColor = new SolidBrush(FontColor.Color);

			// specific of this type of text
			aux.UseAngloSaxonFormat = m_UseAngloSaxonFormat;
			aux.SplitOn2Rows = m_SplitOn2Rows;
			aux.DateStyle = m_DateStyle;
			// SampleDate overwrites both preview indexes, so the copy restores them from this
			// object afterwards.
			aux.SampleDate = m_SampleDate;

			for (int i = 0; i < m_pMonthStrings.Length; i++)
			{
				aux.m_pMonthStrings[i] = m_pMonthStrings[i];
			}
			for (int i = 0; i < m_pWeekdayStrings.Length; i++)
			{
				aux.m_pWeekdayStrings[i] = m_pWeekdayStrings[i];
			}

			aux.PreviewMonthIndex = m_PreviewMonthIndex;
			aux.PreviewWeekdayIndex = m_PreviewWeekdayIndex;

			return aux;
		}


		public override int SelectedText
		{
			get
			{
				return base.SelectedText;
			}
			set
			{
				base.SelectedText = value;
			}
		}



		/// <summary>
		/// Loads a RgbText object from the text contained in the fileContent parameter
		/// </summary>
		/// <param name="fileContent">String containing the config file contents</param>
		/// <remarks>Requires the feeding text to be formatted in the INI fashion</remarks>
		public override void Load(StringBuilder fileContent, string strPath = "")
		{
			// The keys go in the order DateStyle, then the AngloSaxon flag, then weekday 0 to 6,
			// month 0 to 11, SplitOn2Rows and SampleDate. Collection indexes start at 1, so the
			// weekdays sit at 3 to 9, the months at 10 to 21, SplitOn2Rows at 22 and SampleDate at
			// 23. base.Load is expected to replace each key with its read value.
			m_AdditionalEsportableInfo = new Collection();
			m_AdditionalEsportableInfo.Add("DateStyle", null, null, null);
			m_AdditionalEsportableInfo.Add("DateStyle_UseAngloSaxonFormat", null, null, null);

			for (int i = 0; i < 7; i++)
			{
				m_AdditionalEsportableInfo.Add(string.Format("DateMsg_WeekdayText{0}", i), null, null, null);
			}
			for (int i = 0; i < 12; i++)
			{
				m_AdditionalEsportableInfo.Add(string.Format("DateMsg_MonthText{0}", i), null, null, null);
			}
			m_AdditionalEsportableInfo.Add("DateMsg_SplitOn2Rows", null, null, null);
			m_AdditionalEsportableInfo.Add("DateMsg_SampleDate", null, null, null);


			base.Load(fileContent, strPath);


			// If entry 1 still holds its key name, the base found no values, and every date
			// setting keeps its current value.
			if (m_AdditionalEsportableInfo[1].ToString() == "DateStyle")
			{
				return;
			}
			else
			{
				// For the TFT43P resolution the loaded style is ignored and always forced to 7. A
				// missing or unparsable style elsewhere falls back to 3.
				if (Settings.Default.Resolution == "TFT43P")
				{
					DateStyle = 7;
				}
				else
				{
					try
					{
						DateStyle = short.Parse(string.Format("{0}", m_AdditionalEsportableInfo[1]));
					}
					catch
					{
						DateStyle = 3;
					}
				}
            }

			try
			{
                UseAngloSaxonFormat = bool.Parse(string.Format("{0}", m_AdditionalEsportableInfo[2]));
			}
			catch
			{
				UseAngloSaxonFormat = false;
            }
			try
			{
				for (int i = 0; i < 7; i++)
				{
					m_pWeekdayStrings[i] = string.Format("{0}", m_AdditionalEsportableInfo[i + 3]);
                }
			}
			catch
			{
            }

			try
			{
				for (int i = 0; i < 12; i++)
				{
					// The check looks at entry i + 9 but reads entry i + 10, so it tests the
					// neighbouring slot.
					if (m_AdditionalEsportableInfo[i + 9] != null)
					{
						m_pMonthStrings[i] = string.Format("{0}", m_AdditionalEsportableInfo[i + 10]);
                    }
				}
			}
			catch
			{
            }

			try
			{
				SplitOn2Rows = bool.Parse(string.Format("{0}", m_AdditionalEsportableInfo[22]));
			}
			catch
			{
				SplitOn2Rows = false;
            }

			try
			{
				// If the sample date is missing or unparsable, the current time is used instead,
				// so the preview differs from one load to the next.
				SampleDate = DateTime.Parse(string.Format("{0}", m_AdditionalEsportableInfo[23]));
			}
			catch
			{
				SampleDate = DateTime.Now;
			}






			if (m_AdditionalEsportableInfo != null)
				m_AdditionalEsportableInfo.Clear();
			m_AdditionalEsportableInfo = null;

			// The collection is dropped after use so the base does not reuse these keys in a later
			// call.
			SelectedText = 0;
		}



		public override void Save(ref TextWriter f, string strPath = "", bool bForceBmpExt = false, bool bForcePngExt = false, bool bRemoveDuplicateNames = false)
		{
			m_AdditionalEsportableInfo = new Collection();

			// TFT43P always saves style 2, while Load forces 7 for that resolution; so the style
			// stored for TFT43P never round-trips.
			if (Settings.Default.Resolution == "TFT43P")
			{
				m_AdditionalEsportableInfo.Add("DateStyle=2", null, null, null);
			}
			else
			{
				m_AdditionalEsportableInfo.Add(string.Format("DateStyle={0}", DateStyle), null, null, null);
			}



			m_AdditionalEsportableInfo.Add(string.Format("DateStyle_UseAngloSaxonFormat={0}", m_UseAngloSaxonFormat), null, null, null);

			for (int i = 0; i < 7; i++)
			{
				m_AdditionalEsportableInfo.Add(string.Format("DateMsg_WeekdayText{0}={1}", i, m_pWeekdayStrings[i]), null, null, null);
			}

			for (int i = 0; i < 12; i++)
			{
				m_AdditionalEsportableInfo.Add(string.Format("DateMsg_MonthText{0}={1}", i, m_pMonthStrings[i]), null, null, null);
            }
            m_AdditionalEsportableInfo.Add(string.Format("DateMsg_SplitOn2Rows={0}", SplitOn2Rows), null, null, null);
			// SampleDate is written in the current culture's format, and DateTime.Parse reads it
			// back in that culture. A file moved between cultures can fail to parse, in which case
			// Load falls back to the current time.
			m_AdditionalEsportableInfo.Add(string.Format("DateMsg_SampleDate={0}", SampleDate), null, null, null);

			base.Save(ref f, strPath, bForceBmpExt, bForcePngExt, bRemoveDuplicateNames);


			if (m_AdditionalEsportableInfo != null)
				m_AdditionalEsportableInfo.Clear();
			m_AdditionalEsportableInfo = null;
		}




		public override NameValueCollection LoadDefaultValues(StringBuilder defaultPrjContent, int forWichOrientation)
		{
			// Each field starts at its default (style 3, flags false) before the file is read, and
			// a value that does not parse resets it to that default.
			NameValueCollection nvCollection = base.LoadDefaultValues(defaultPrjContent, forWichOrientation);

			// defaults
			m_DefaultDateStyle[forWichOrientation] = 3;
			m_DefaultUseAngloSaxonFormat[forWichOrientation] = false;
			m_DefaultSplitOn2Rows[forWichOrientation] = false;

			if (nvCollection != null)
			{

				if (nvCollection["DateStyle"] != null)
				{
					try
					{
						m_DefaultDateStyle[forWichOrientation] = short.Parse(nvCollection["DateStyle"]);
					}
					catch
					{
						m_DefaultDateStyle[forWichOrientation] = 3;
                    }
				}
				if (nvCollection["DateStyle_UseAngloSaxonFormat"] != null)
				{
					try
					{
						m_DefaultUseAngloSaxonFormat[forWichOrientation] = bool.Parse(nvCollection["DateStyle_UseAngloSaxonFormat"]);
					}
					catch
					{
						m_DefaultUseAngloSaxonFormat[forWichOrientation] = false;
                    }
				}
				if (nvCollection["DateMsg_SplitOn2Rows"] != null)
				{
					try
					{
						m_DefaultSplitOn2Rows[forWichOrientation] = bool.Parse(nvCollection["DateMsg_SplitOn2Rows"]);
					}
					catch
					{
						m_DefaultSplitOn2Rows[forWichOrientation] = false;
                    }
				}

				//'default weekday texts
				if (m_pWeekdayStrings != null)
				{
					if (forWichOrientation == 0)
						m_DefaultWeekdayTextsH = new string[m_pWeekdayStrings.Length];
					else
						m_DefaultWeekdayTextsV = new string[m_pWeekdayStrings.Length];

					for (int i = 0; i < m_pWeekdayStrings.Length; i++)
					{
						string tmpIdx = string.Format("DateMsg_WeekdayText{0}", i);
						if (forWichOrientation == 0)
						{
							// Each default text is first taken from the current name, then
							// overridden by the file if the file has that key. This means the
							// defaults depend on which names were loaded before.
							m_DefaultWeekdayTextsH[i] = m_pWeekdayStrings[i];
							if (nvCollection[tmpIdx] != null)
							{
								try
								{
									m_DefaultWeekdayTextsH[i] = nvCollection[tmpIdx];
								}
								catch
								{
                                }
							}
						}
						else
						{
							m_DefaultWeekdayTextsV[i] = m_pWeekdayStrings[i];
							if (nvCollection[tmpIdx] != null)
							{
								try
								{
									m_DefaultWeekdayTextsV[i] = nvCollection[tmpIdx];
								}
								catch
								{
                                }
							}
						}
					}
				}

				//'default month texts
				if (m_pMonthStrings != null)
				{
					if (forWichOrientation == 0)
						m_DefaultMonthTextsH = new string[m_pMonthStrings.Length];
					else
						m_DefaultMonthTextsV = new string[m_pMonthStrings.Length];

					for (int i = 0; i < m_pMonthStrings.Length; i++)
					{
						string tmpIdx = string.Format("DateMsg_MonthText{0}", i);
						if (forWichOrientation == 0)
						{
							m_DefaultMonthTextsH[i] = m_pMonthStrings[i];
							if (nvCollection[tmpIdx] != null)
							{
								try
								{
									m_DefaultMonthTextsH[i] = nvCollection[tmpIdx];
								}
								catch
								{
                                }
							}
						}
						else
						{
							m_DefaultMonthTextsV[i] = m_pMonthStrings[i];
							if (nvCollection[tmpIdx] != null)
							{
								try
								{
									m_DefaultMonthTextsV[i] = nvCollection[tmpIdx];
								}
								catch
								{
                                }
							}
						}
					}
				}

				nvCollection.Clear();
			}


			// The base collection has already been emptied above, so callers always get null.
			return null;
			// not used here...
		}

		/// <summary>
		/// Exports the RgbText images and definitions to the supplied file paths
		/// </summary>
		/// <param name="Path">Location where the files will be saved</param>
		/// <param name="PixelFormat">Pixel format of the exported images</param>
		public override void ExportBitmaps(string Path, PixelFormat PixelFormat, ref ImageCodecInfo encode, ref EncoderParameters Prms, bool bRotate, ref string[] pItems, ref string[] pFileNames, ITextLogger logger)
		{
			// keep as is
			base.ExportBitmaps(Path, PixelFormat, ref encode, ref Prms, bRotate, ref pItems, ref pFileNames, logger);
		}

		/// <summary>
		/// Exports the RgbText images and definitions to the supplied file paths
		/// </summary>
		/// <param name="Path">Location where the files will be saved</param>
		/// <param name="PixelFormat">Pixel format of the exported images</param>
		public override void Export2ColorsBitmaps(string Path, PixelFormat PixelFormat, ref ImageCodecInfo encode, ref EncoderParameters Prms, bool bRotate, ref string[] pItems, ref string[] pFileNames, ITextLogger logger)
		{
			// keep as is
			base.Export2ColorsBitmaps(Path, PixelFormat, ref encode, ref Prms, bRotate, ref pItems, ref pFileNames, logger);
		}


		/// <summary>
		/// Writes the specific text configuration to the specified TextWriter
		/// </summary>
		/// <param name="f">A StreamWriter or StringWriter object</param>
		/// <param name="strRelativePath">String containing the relative path from where this method is executed and Launchpath</param>
		/// <remarks>
		/// This method is normally called by derived classes only, after :1) checking the IntersectsDisplayRect property for termo objects; 2) sorting the list of displayRects; 3) checking that this object is part of a screen or of a Default screen. 
		/// It re-creates the string that is saved to the configuration file (*.csv)
		/// It is typically overloaded by the derived classes thus resulting in specific config strings
		/// </remarks>
		public override void WriteConfig(ref TextWriter f, string strRelativePath)
		{
			f.WriteLine(m_strFileSection);
			f.WriteLine(string.Format("Used={0}", Used));
			f.WriteLine(string.Format("DisplayRect.Left={0}", m_DisplayRect.Left));
			f.WriteLine(string.Format("DisplayRect.Top={0}", m_DisplayRect.Top));
			// Right and Bottom are written as inclusive pixel coordinates, one less than
			// Rectangle.Right and Rectangle.Bottom. For example, Left 10 with Width 100 gives
			// Right=109.
			f.WriteLine(string.Format("DisplayRect.Right={0}", (m_DisplayRect.Right - 1)));
			f.WriteLine(string.Format("DisplayRect.Bottom={0}", (m_DisplayRect.Bottom - 1)));
			f.WriteLine(string.Format("TransparentColor={0}", TransparentColor));

			// TFT43P writes a fixed DateStyle=2 without the prefix, a 16-bit colour value and a
			// SplitOn2Rows key with a fixed "ID_DateMsg_" name. Other resolutions write the
			// prefixed keys with separate RGB components.
			if (Settings.Default.Resolution == "TFT43P")
			{
				f.WriteLine("DateStyle=2");
				f.WriteLine(string.Format("{0}Font={1}", m_Prefix, FontFileNameExported));
				f.WriteLine(string.Format("{0}FontColor={1}", m_Prefix, FontColorDesc16));
				f.WriteLine(string.Format("{0}TextAlign={1}", m_Prefix, TextAlignment));
				f.WriteLine(string.Format("ID_DateMsg_SplitOn2Rows={0}", SplitOn2Rows));
			}
			else
			{
				f.WriteLine(string.Format("{0}DateStyle={1}", m_Prefix, DateStyle));
				f.WriteLine(string.Format("{0}DateStyle_UseAngloSaxonFormat={1}", m_Prefix, UseAngloSaxonFormat));
				f.WriteLine(string.Format("{0}Font={1}", m_Prefix, FontFileNameExported));
				f.WriteLine(string.Format("{0}FontColor_Red={1}", m_Prefix, FontColor.Color.R));
				f.WriteLine(string.Format("{0}FontColor_Green={1}", m_Prefix, FontColor.Color.G));
				f.WriteLine(string.Format("{0}FontColor_Blue={1}", m_Prefix, FontColor.Color.B));
				f.WriteLine(string.Format("{0}TextAlign={1}", m_Prefix, TextAlignment));
				f.WriteLine(string.Format("{0}Size={1}", m_Prefix, FontStyle.Size));
				f.WriteLine(string.Format("{0}Gradient={1}", m_Prefix, UseGradient));
				f.WriteLine(string.Format("{0}Shadow={1}", m_Prefix, UseShadow));
				f.WriteLine(string.Format("{0}Scrolling={1}", m_Prefix, Scrolling));
			}

			// save strings
			int i = 0;
			for (i = 0; i < m_pWeekdayStrings.Length; i++)
				f.WriteLine("{0}WeekdayText{1}={2}", m_Prefix, i, m_pWeekdayStrings[i]);
			for (i = 0; i < m_pMonthStrings.Length; i++)
				f.WriteLine("{0}MonthText{1}={2}", m_Prefix, i, m_pMonthStrings[i]);

			f.WriteLine();
		}




		public override void DrawFor43Inches(ref Graphics gr, StandardRotations rotation, bool forceTranspColorToFirstPixel = false)
		{
			// keep as is
			base.DrawFor43Inches(ref gr, rotation, false);
		}

		private void BuildPreviewText()
		{
			set_PreviewText(0, BuildPreviewText(m_DateStyle, m_PreviewMonthIndex, m_PreviewWeekdayIndex));
		}

		public string BuildPreviewText(short dateStyle)
		{
			return BuildPreviewText(dateStyle, m_PreviewMonthIndex, m_PreviewWeekdayIndex);
		}

		public string BuildPreviewText(short dateStyle, int prevMonthIdx, int prevWeekdayIdx)
		{
			// The output depends on the order flag: European order puts the day first, and US
			// order puts the month first with commas. An unknown style leaves the text empty, and
			// a null or out-of-range name stops formatting at that point, returning whatever was
			// already built.
			StringBuilder outStr = new StringBuilder();
			try
			{

				if (m_UseAngloSaxonFormat == false)
					switch (dateStyle)
					{
						case 0:
							outStr.AppendFormat("{0:dd/MM}", m_SampleDate);
							break;
						case 1:
							outStr.AppendFormat("{0:dd/MM/yyyy}", m_SampleDate);
							break;
						case 2:
							outStr.AppendFormat("{0:dd} {1}", m_SampleDate, m_pMonthStrings[prevMonthIdx]);
							break;
						case 3:
							outStr.AppendFormat("{0:D2} {1} {2}", m_SampleDate.Day, m_pMonthStrings[prevMonthIdx], m_SampleDate.Year);
							break;
						case 4:
							outStr.AppendFormat("{0} {1:dd/MM}", m_pWeekdayStrings[prevWeekdayIdx], m_SampleDate);
							break;
						case 5:
							outStr.AppendFormat("{0} {1:dd/MM/yyyy}", m_pWeekdayStrings[prevWeekdayIdx], m_SampleDate);
							break;
						case 6:
							outStr.AppendFormat("{0} {1:dd} {2}", m_pWeekdayStrings[prevWeekdayIdx], m_SampleDate, m_pMonthStrings[prevMonthIdx]);
							break;
						case 7:
							// Only the European order of style 7 honours SplitOn2Rows; the US
							// order always stays on one row.
							if (m_SplitOn2Rows == false)
								outStr.AppendFormat("{0} {1:D2} {2} {3}", m_pWeekdayStrings[prevWeekdayIdx], m_SampleDate.Day, m_pMonthStrings[prevMonthIdx], m_SampleDate.Year);
							else
								outStr.AppendFormat("{0}\r\n{1:D2} {2} {3}", m_pWeekdayStrings[prevWeekdayIdx], m_SampleDate.Day, m_pMonthStrings[prevMonthIdx], m_SampleDate.Year);
							break;
					}
				else
				{
					switch (dateStyle)
					{
						case 0:
							outStr.AppendFormat("{0:MM/dd}", m_SampleDate);
							break;
						case 1:
							outStr.AppendFormat("{0:MM/dd/yyyy}", m_SampleDate);
							break;
						case 2:
							outStr.AppendFormat("{0} {1:dd}", m_pMonthStrings[prevMonthIdx], m_SampleDate);
							break;
						case 3:
							outStr.AppendFormat("{0} {1:D2}, {2}", m_pMonthStrings[prevMonthIdx], m_SampleDate.Day, m_SampleDate.Year);
							break;
						case 4:
							outStr.AppendFormat("{0}, {1:MM/dd}", m_pWeekdayStrings[prevWeekdayIdx], m_SampleDate);
							break;
						case 5:
							outStr.AppendFormat("{0}, {1:MM/dd/yyyy}", m_pWeekdayStrings[prevWeekdayIdx], m_SampleDate);
							break;
						case 6:
							outStr.AppendFormat("{0}, {1} {2:dd}", m_pWeekdayStrings[prevWeekdayIdx], m_pMonthStrings[prevMonthIdx], m_SampleDate);
							break;
						case 7:
							outStr.AppendFormat("{0}, {1} {2:D2}, {3}", m_pWeekdayStrings[prevWeekdayIdx], m_pMonthStrings[prevMonthIdx], m_SampleDate.Day, m_SampleDate.Year);
							break;
					}
				}

			}
			catch (Exception ex)
			{
				string s = ex.Message;
            }

			return outStr.ToString();
        }

	}

}
