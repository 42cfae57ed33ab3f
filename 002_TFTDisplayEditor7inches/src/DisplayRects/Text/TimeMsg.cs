using Microsoft.VisualBasic;
using System;
using System.Drawing;
using System.Windows.Forms;


using LordaLia.Forms;

using LordaLia.Drawing.DisplayRects;

namespace TFTDisplayEditor_7_inches.DisplayRects.Text
{
	/// <summary>
	/// Time field whose preview is always shown as "HH:mm", built from three text fields: the
	/// hours, ":" and the minutes.
	/// </summary>
	public class TimeMsg : GenericText
	{


		public TimeMsg(DisplayItem itemName, string sectionPrefix, IDX associatedRowIndex, bool testForIntersect, bool usedAsDefault, string parentScreenName)
			: base(itemName, associatedRowIndex, testForIntersect, "[RGB565.TimeMsg]", "PreviewText", "ID_TimeMsg_", -1, usedAsDefault, parentScreenName)
		{
			m_strFileSection = string.Format("[RGB565.{0}TimeMsg]", sectionPrefix);
			m_Prefix = string.Format("ID_{0}TimeMsg_", sectionPrefix);
		}

		public override DisplayRect DeepCopy()
		{
			// m_strFileSection, which already holds "[RGB565.…TimeMsg]", is passed as the section
			// prefix, so the copy's section and prefix nest it a second time.
			TimeMsg aux = new TimeMsg(ItemName, m_strFileSection, (IDX)AssociatedRowIndex, false, this.get_UsedAsDefault((int)(Global.IsDisplayVertical ? DisplayOrientations.Vertical : DisplayOrientations.Horizontal)), "");

			aux.DisplayRect = new Rectangle(m_DisplayRect.Left, m_DisplayRect.Top, m_DisplayRect.Width, m_DisplayRect.Height);
			aux.Used = Used;
			aux.FontStyle = new Font(FontStyle, FontStyle.Style);
			aux.FontColor = new SolidBrush(FontColor.Color);

			for (int i = 0; i < PreviewTextCount; i++)
			{
				aux.set_PreviewText(i, get_PreviewText(i));
			}

			return aux;
		}




		/// <summary>
		/// Gets of set the string associated with the PreviewText index
		/// </summary>
		/// <param name="Index">Index of the PreviewText array to get or set</param>
		/// <returns>A string containing the value of the PreviewText at the specified index</returns>
		public override string get_PreviewText(int Index = 0)
		{
			return base.get_PreviewText(Index);
		}

		/// <summary>
		/// Gets of set the string associated with the PreviewText index
		/// </summary>
		/// <param name="Index">Index of the PreviewText array to get or set</param>
		/// <returns>A string containing the value of the PreviewText at the specified index</returns>
		public override void set_PreviewText(int Index = 0, string value = "")
		{
			// Any text that does not parse as a date or time, including an empty one, shows the
			// current time instead, so the preview can never hold anything but HH:mm.
			DateTime timeValue;

			try
			{
				timeValue = DateTime.Parse(value);
			}
			catch
			{
				timeValue = DateTime.Now;
			}
			// The fields are set before the joined preview is built, because the text given to the
			// base is built from TextFields.
			SetTextFields(3, new string[] { string.Format("{0:D2}", timeValue.Hour), ":", string.Format("{0:D2}", timeValue.Minute) });
			Separator = ":";
			base.set_PreviewText(Index, string.Format("{0}{1}{2}", TextFields[0], TextFields[1], TextFields[2]));
		}


	}

}
