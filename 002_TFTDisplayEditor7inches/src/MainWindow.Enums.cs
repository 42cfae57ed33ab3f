/*
 * Keyboard and text handlers for the in-place text box over a text rectangle, plus the enums that
 * index the editor's parameter grid. On each key, the handlers check whether the selected grid row
 * is multi-line text and Shift is involved, then decide whether Return adds a newline or commits
 * the text through UpdateTextFromView. On each text change, the text is measured with the 0-degree
 * metrics of textRect, and the box is resized and shifted to match the rectangle's alignment. The
 * IDX enum gives every display parameter a fixed number from its position in the list.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Media;
using Microsoft.Win32;
using System.Windows.Forms;
using TFTDisplayEditor_7_inches.DisplayRects;
using LordaLia.Drawing.DisplayRects;
using System.Drawing;
using System.Drawing.Imaging;
using Xceed.Wpf.Toolkit;
using Microsoft.Win32;
using System.Windows.Interop;
using System.Windows.Media;
using System.Xml.Serialization;
using System.Windows.Threading;
using ICSharpCode.SharpZipLib.Zip;
using System.Windows.Forms.Integration;

namespace TFTDisplayEditor_7_inches
{
	public partial class MainWindow : Window
	{
		#region CONSTANTS

		/// <summary>
		/// Describes an edge on each axis; a field set to None means no edge on that axis.
		/// </summary>
		private struct Border
		{
			public BorderHor Horizontal;
			public BorderVer Vertical;
		};

		/// <summary>
		/// None is -1, so Left and Top are 0 and Right and Bottom are 1.
		/// </summary>
		private enum BorderHor { None = -1, Left, Right };
		private enum BorderVer { None = -1, Top, Bottom };

		#endregion

		#region VIEW OVERRIDES
		/// <summary>
		/// AcceptsReturn is worked out again on every key. It is true only when the key is a Shift
		/// key or Shift is held, and the selected grid row is multi-line text; any other key, or no
		/// selected row, clears it.
		/// </summary>
		private void BaseView_KeyDown(object tbox, System.Windows.Input.KeyEventArgs args)
		{
			TargetDisplayParameter p = (TargetDisplayParameter)gridBase.SelectedItem;

			if ((p != null) && (p.PropertyType == TargetDisplayParameter.PropertyTypes.TextMultiLine))
			{
				if ((args.Key == Key.LeftShift) || (args.Key == Key.RightShift) ||
					((Keyboard.Modifiers & ModifierKeys.Shift) != 0))
				{
					textBox.AcceptsReturn = true;
				}
				else
				{
					textBox.AcceptsReturn = false;
				}
			}
			else textBox.AcceptsReturn = false;

			// AcceptsReturn was just recomputed for this same key, so Shift+Return on a multi-line
			// row adds a newline instead of committing.
			if (args.Key == Key.Return)
			{
				if (!textBox.AcceptsReturn)
				{
					UpdateTextFromView();
				}
			}
		}

		/// <summary>
		/// Clearing the flag means the next edit starts in single-line mode until Shift is seen
		/// again.
		/// </summary>
		private void BaseView_LostFocus(object tbox, System.Windows.Input.KeyEventArgs args)
		{
			textBox.AcceptsReturn = false;
		}

		private void BaseView_TextChanged(object tbox, System.Windows.Controls.TextChangedEventArgs args)
		{
			float marginX = 0, marginY = 0, fontHeight = 0;

			// The text is measured at 0 degrees, and the height used below is written back through
			// fontHeight.
			System.Drawing.Size messageSize = textRect.GetTextMetrics43Inches(
				ref gr,
				StandardRotations._0deg,
				ref marginX,
				ref marginY,
				ref fontHeight,
				textBox.Text);
			// Three is added to the measured width, then the result is capped at the target
			// display width; for example, 120 becomes 123, and 900 on an 800-wide display becomes
			// 800.
			int messageWidth = messageSize.Width + 3;

			if (messageWidth > Global.TargetDisplayResolution.Width)
			{
				messageWidth = Global.TargetDisplayResolution.Width;
			}

			// Left alignment keeps this 0, so the box starts at the rectangle's left edge.
			double leftRelToRect = 0;

			// Handle text allignment

			if (textRect.TextAlignment == TextDisplayRect.TextAlignments.Center)        // Text must be centered
			{
				// For example, ViewWidth 200 and messageWidth 123 give 0.5 × 77 = 38.5, and
				// Math.Round rounds half to even, giving 38. Text wider than the view makes the
				// offset negative.
				leftRelToRect = (int)Math.Round(0.5 * (textRect.ViewWidth - messageWidth));
			}
			else if (textRect.TextAlignment == TextDisplayRect.TextAlignments.Right)   // Text must be Right aligned
			{
				leftRelToRect = textRect.ViewWidth - messageWidth;
			}

			// Subtracting the font height from the view height puts the box against the bottom
			// edge of the rectangle.
			double topRelToRect = textRect.ViewHeight - fontHeight;

			textBox.Width = messageWidth;
			textBox.Height = fontHeight;
			textBox.Margin = new Thickness(leftRelToRect, topRelToRect, 0, 0);
		}         
		#endregion
	}

	/// <summary>
	/// The values run from 0 (Text) to 6 (UpDown) in declaration order.
	/// </summary>
	public enum DataGridCellType
	{
		Text = 0, NumericText, ComboBox, Image, Font, Color, UpDown
	}

	/// <summary>
	/// Unused is -1, so TargetLanguage is 0 and each member after it is one higher. Inserting or
	/// reordering members changes the number of every member that follows.
	/// </summary>
	public enum IDX
	{
		Unused = -1,

		TargetLanguage,
		AutoTurnOffLcdBacklight_Seconds,

		DisplayLight_Level,
		WorkingMode_Select,
		ContactType,

		PhasingFloor,

		GongType,
		GongVolume,

		ScreenSaverActivationTimeSec,
		ScreenSaverDurationTimeSec,

		/// <summary>
		/// With ten members before it, Background_Used has the value 10.
		/// </summary>
		Background_Used,
		Background_Left,
		Background_Top,

		Background_Width,
		Background_Height,

		Background_LinkToFloor,

		Background_SlideShowTime,

		Background_Image,
		Background_Color,

		DefaultUserBackground_Used,
		DefaultUserBackground_Left,
		DefaultUserBackground_Top,

		DefaultUserBackground_Width,
		DefaultUserBackground_Height,

		DefaultUserBackground_Image,

		DefaultUserBackground_ActivationTimeSec,
		DefaultUserBackground_DurationTimeSec,

		SplashScreen_Used,
		SplashScreen_Left,
		SplashScreen_Top,

		SplashScreen_Width,
		SplashScreen_Height,

		SplashScreen_Image,

		LiftUpDownArrow_Used,
		LiftUpDownArrow_Left,
		LiftUpDownArrow_Top,

		LiftUpDownArrow_Width,
		LiftUpDownArrow_Height,

		LiftUpDownArrow_AnimationType,

		LiftUpArrow_Image0,
		LiftUpArrow_Image1,
		LiftUpArrow_Image2,
		LiftUpArrow_Image3,
		LiftUpArrow_Image4,

		LiftDownArrow_Image0,
		LiftDownArrow_Image1,
		LiftDownArrow_Image2,
		LiftDownArrow_Image3,
		LiftDownArrow_Image4,

		LiftFixUpDownArrow_Image,
		LiftFixUpArrow_Image,
		LiftFixDownArrow_Image,  

		/// <summary>
		/// The floor text block has no _Used member, unlike the other optional blocks that start
		/// with one.
		/// </summary>
		FloorText_Font,
		FloorText_FontColor,
		FloorText_TextAlignment,

		FloorText_Left,
		FloorText_Top,

		FloorText_Width,
		FloorText_Height,

		FloorText_PreviewText,

		DateText_Used,
		DateText_Style,
		DateText_Font,
		DateText_FontColor,

		DateText_TextAlignment,
		DateText_SpanOn2Rows,

		DateText_Left,
		DateText_Top,

		DateText_Width,
		DateText_Height,

		DateText_Sunday,
		DateText_Monday,
		DateText_Tuesday,
		DateText_Wednesday,
		DateText_Thursday,
		DateText_Friday,
		DateText_Saturday,

		DateText_January,
		DateText_February,
		DateText_March,
		DateText_April,
		DateText_May,
		DateText_June,
		DateText_July,
		DateText_August,
		DateText_September,
		DateText_October,
		DateText_November,
		DateText_December,

		TimeText_Used,
		TimeText_Font,
		TimeText_FontColor,

		TimeText_Left,
		TimeText_Top,

		TimeText_Width,
		TimeText_Height,

		TimeText_PreviewText,

		LiftState_Used,
		LiftState_Left,
		LiftState_Top,

		LiftState_Width,
		LiftState_Height,

		/// <summary>
		/// The eleven lift-state images here are in the same state order as the eleven _Text
		/// members under LiftStateMsg.
		/// </summary>
		LiftState_AlarmActive_Image0,
		LiftState_AlarmReceived_Image0,
		LiftState_PowerFailure_Image0,
		LiftState_Error_Image0,
		LiftState_Fire_Image0,
		LiftState_FullLoad_Image0,
		LiftState_Init_Image0,
		LiftState_Maintain_Image0,
		LiftState_OutOfOrder_Image0,
		LiftState_Overload_Image0,
		LiftState_VIP_Image0,

		LiftStateMsg_Used,
		LiftStateMsg_Font,
		LiftStateMsg_FontColor,
		LiftStateMsg_TextAlignment,

		LiftStateMsg_Left,
		LiftStateMsg_Top,

		LiftStateMsg_Width,
		LiftStateMsg_Height,

		LiftStateMsg_AlarmActive_Text,
		LiftStateMsg_AlarmReceived_Text,
		LiftStateMsg_PowerFailure_Text,
		LiftStateMsg_Error_Text,
		LiftStateMsg_Fire_Text,
		LiftStateMsg_FullLoad_Text,
		LiftStateMsg_Init_Text,
		LiftStateMsg_Maintain_Text,
		LiftStateMsg_OutOfOrder_Text,
		LiftStateMsg_Overload_Text,
		LiftStateMsg_VIP_Text,

		CE_Used,
		CE_Left,
		CE_Top,

		CE_Width,
		CE_Height,

		CE_Image,

		Logo_Used,
		Logo_Left,
		Logo_Top,

		Logo_Width,
		Logo_Height,

		Logo_Image,

		SerialNumber_Used,
		SerialNumber_Font,
		SerialNumber_FontColor,
		SerialNumber_TextAlignment,

		SerialNumber_Left,
		SerialNumber_Top,

		SerialNumber_Width,
		SerialNumber_Height,

		SerialNumber_Text,

		Capacity_Used,
		Capacity_Font,
		Capacity_FontColor,
		Capacity_TextAlignment,

		Capacity_Left,
		Capacity_Top,

		Capacity_Width,
		Capacity_Height,

		Capacity_Text,

		Temperature_Used,
		Temperature_Font,
		Temperature_FontColor,
		Temperature_TextAlignment,

		Temperature_Left,
		Temperature_Top,

		Temperature_Width,
		Temperature_Height,

		/// <summary>
		/// Temperature_Text is the last member and has the highest value.
		/// </summary>
		Temperature_Text,
	};
}
