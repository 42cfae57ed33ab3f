/*
 * Builds the editable items of one screen: text fields, an analogue clock and a media play list.
 * Each Add method creates a display object, gives it a rectangle, limits and transparency, and
 * then builds a tree of TargetDisplayParameter entries. The root of each tree is a True/False
 * "Used" combo, and its children are the coordinates and the settings for that item type. The
 * root's ValueChanged is forwarded to m_SomeValueChanged and the root goes into
 * m_TargetDisplayParameters, while the item goes into m_DisplayRects and into either
 * m_StandardTextRects or m_StandardImageRects. Many choices depend on the Resolution setting,
 * compared with "TFT43P" and "TFT70P".
 */
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows;
using System.Windows.Ink;
using System.Windows.Media;
using System.Windows.Threading;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;


namespace TFTDisplayEditor_7_inches
{
    public partial class ParametersGroup : UserControl
    {

        #region INTERFACE


        /// <summary>
        /// Builds one text item for this screen, sets its geometry, font, previews and limits, then
        /// attaches a settings tree whose root "Used" parameter reports every change through
        /// m_SomeValueChanged. The item is added to both m_StandardTextRects and m_DisplayRects.
        /// </summary>
        public void AddTextRect(LordaLia.Drawing.DisplayRects.DisplayItem type, Rectangle rect, Font fontStyle, System.Drawing.Brush fontColor, LordaLia.Drawing.DisplayRects.TextDisplayRect.TextAlignments textAlignment, string[] texts, bool isUsed, bool transparentBkground, bool monospaceHeight, string fileSectionHeader, string imageDescriptor, string exportPrefix, string descKey, string[] msgCaptionKeys = null)
        {
            // Declared as the base text type so that whichever subclass the branches below create
            // runs through the same geometry, font and limit setup afterwards.
            DisplayRects.Text.GenericText genTxt = null;


            // The concrete class is chosen by item type. LiftStateMessage and WeekMessage become
            // GenericMultiText sized by texts.Length, so texts must not be null for them.
            // DateMessage becomes DateMsg and TimeMessage becomes TimeMsg, and every other type
            // becomes a plain GenericText that also receives exportPrefix.
            if (type == LordaLia.Drawing.DisplayRects.DisplayItem.LiftStateMessage)
            {
                genTxt = new DisplayRects.Text.GenericMultiText(LordaLia.Drawing.DisplayRects.DisplayItem.LiftStateMessage, fileSectionHeader, imageDescriptor, m_fileSectionPrefix, "LiftStateMsg", IDX.LiftStateMsg_Used, false, texts.Length, isUsed, this.ScreenName);
            }
            else if (type == LordaLia.Drawing.DisplayRects.DisplayItem.WeekMessage)
            {
                genTxt = new DisplayRects.Text.GenericMultiText(LordaLia.Drawing.DisplayRects.DisplayItem.WeekMessage, fileSectionHeader, imageDescriptor, m_fileSectionPrefix, "WeekDayMsg", IDX.Unused, false, texts.Length, isUsed, this.ScreenName);
            }
            else if (type == LordaLia.Drawing.DisplayRects.DisplayItem.DateMessage)
            {
                // DateMsg takes no texts, header or descriptor; its content comes from the style,
                // weekday and month defaults assigned right after it.
                genTxt = new DisplayRects.Text.DateMsg(LordaLia.Drawing.DisplayRects.DisplayItem.DateMessage, IDX.DateText_Used, false, isUsed, this.ScreenName, m_fileSectionPrefix);
                DisplayRects.Text.DateMsg dateItem = genTxt as DisplayRects.Text.DateMsg;
                // The default style is 7 on TFT43P and 3 otherwise. Those are the last entries of
                // the style combos built later, which offer styles 0 to 7 on TFT43P and 0 to 3 on
                // TFT70P.
                if (TFTDisplayEditor_7_inches.Properties.Settings.Default.Resolution == "TFT43P")
                {
                    dateItem.DateStyle = 7;
                    dateItem.UseAngloSaxonFormat = false;
                }
                else
                {
                    dateItem.DateStyle = 3;
                    dateItem.UseAngloSaxonFormat = false;
                }
                dateItem.SplitOn2Rows = false;
                // Names are looked up through Global.Strings by key, and key i fills slot i. The
                // style combo entries built further down render these names, so this must run
                // before that combo is built.
                string[] strKeys = Global.DEFAULT_WEEKDAYS_KEYS;
                for (int i = 0; i < strKeys.Length; i++)
                    dateItem.set_WeekdayStrings(i, Global.Strings(strKeys[i]));
                strKeys = Global.DEFAULT_MONTHS_KEYS;
                for (int i = 0; i < strKeys.Length; i++)
                    dateItem.set_MonthStrings(i, Global.Strings(strKeys[i]));
                // The shared PreviewTextCount assignment further down skips DateMessage, so this
                // count of 1 is the one kept. SampleDate is the current time when the item is
                // built.
                dateItem.PreviewTextCount = 1;
                dateItem.SampleDate = DateTime.Now;
                dateItem.SelectedText = 0;
            }
            else if (type == LordaLia.Drawing.DisplayRects.DisplayItem.TimeMessage)
            {
                genTxt = new DisplayRects.Text.TimeMsg(LordaLia.Drawing.DisplayRects.DisplayItem.TimeMessage, m_fileSectionPrefix, IDX.TimeText_Used, false, isUsed, this.ScreenName);
            }
            else
            {
                genTxt = new DisplayRects.Text.GenericText(type, IDX.Unused, false, fileSectionHeader, imageDescriptor, exportPrefix, -1, isUsed, this.ScreenName);
            }

            // Setup shared by all text subclasses. The cast requires fontColor to be a SolidBrush,
            // otherwise it throws InvalidCastException.
            genTxt.DisplayRect = rect;
            genTxt.FontStyle = fontStyle;
            genTxt.FontColor = (System.Drawing.SolidBrush)fontColor;
            genTxt.TextAlignment = textAlignment;
            genTxt.TransparentColor = "[0,0,0]";
            if (genTxt.ItemName != LordaLia.Drawing.DisplayRects.DisplayItem.DateMessage)
            {
                // One preview slot per supplied text, or a single slot when texts is null. For
                // example, three texts give PreviewTextCount 3.
                genTxt.PreviewTextCount = (texts != null ? texts.Length : 1);
            }
            genTxt.MonoSpaceHeight = monospaceHeight;
            // With null texts no preview text is written and the slots keep whatever the
            // constructor gave them.
            if (texts != null)
            {
                for (int i = 0; i < texts.Length; i++)
                    genTxt.set_PreviewText(i, texts[i]);   //don't use setPreviewText()...we can't Undo this action, so direct assignment is better
            }

            // WeekMessage starts on today's text. DayOfWeek maps Sunday to 0 and Saturday to 6, so
            // on a Wednesday SelectedText becomes 3 and the fourth text is selected. Every other
            // type starts on text 0.
            if (type != LordaLia.Drawing.DisplayRects.DisplayItem.WeekMessage)
                genTxt.SelectedText = 0;
            else
            {
                DisplayRects.Text.GenericText tmpGenText = genTxt as DisplayRects.Text.GenericText;
                tmpGenText.SelectedText = (int)DateTime.Today.DayOfWeek;
            }
            // Only a FloorMessage on TFT43P gets an unbounded MaxArea. With
            // UnlockFloorMessageLimits it also gets limits that start at -800,-800 and extend
            // int.MaxValue each way. Every other case is bounded by 0,0 and DISPLAY_WIDTH by
            // DISPLAY_HEIGHT.
            if (TFTDisplayEditor_7_inches.Properties.Settings.Default.Resolution == "TFT43P" && type == LordaLia.Drawing.DisplayRects.DisplayItem.FloorMessage)
            {
                genTxt.MaxArea = int.MaxValue;  //unlimited
                if (TFTDisplayEditor_7_inches.Properties.Settings.Default.UnlockFloorMessageLimits)
                    genTxt.Limits = new Rectangle(-800, -800, int.MaxValue, int.MaxValue);
                else
                    genTxt.Limits = new Rectangle(0, 0, Global.DISPLAY_WIDTH, Global.DISPLAY_HEIGHT);
            }
            else
                genTxt.Limits = new Rectangle(0, 0, Global.DISPLAY_WIDTH, Global.DISPLAY_HEIGHT);
            // Every text item has antialiasing removed. The background transparency comes from the
            // caller.
            genTxt.RemoveAntialiasing = true;
            genTxt.TransparentBackground = transparentBkground;





            // Collects the children of the root Used parameter. The capacity of 8 is only a
            // starting size, and the list grows as entries are added.
            List<TargetDisplayParameter> group3Params = new List<TargetDisplayParameter>(8);

            // Four sub-parameters, all bound to genTxt, under one COORDS header entry. Its
            // IsHeader argument is true and these four are passed as its FilledMultiFields.
            List<TargetDisplayParameter> group3SubParams = new List<TargetDisplayParameter>(4);
            group3SubParams.Add(new TargetDisplayParameter(IDScreen: -1, PropertyName: "Left", IsParentGroup: false, IsMsg: false, PropName: TargetDisplayParameter.PropertyNames.Left, PropType: TargetDisplayParameter.PropertyTypes.Text, IsHeader: false, DispRect: genTxt, FilledMultiFields: null, FillFieldsGroup: null));
            group3SubParams.Add(new TargetDisplayParameter(IDScreen: -1, PropertyName: "Top", IsParentGroup: false, IsMsg: false, PropName: TargetDisplayParameter.PropertyNames.Top, PropType: TargetDisplayParameter.PropertyTypes.Text, IsHeader: false, DispRect: genTxt, FilledMultiFields: null, FillFieldsGroup: null));
            group3SubParams.Add(new TargetDisplayParameter(IDScreen: -1, PropertyName: "Width", IsParentGroup: false, IsMsg: false, PropName: TargetDisplayParameter.PropertyNames.Width, PropType: TargetDisplayParameter.PropertyTypes.Text, IsHeader: false, DispRect: genTxt, FilledMultiFields: null, FillFieldsGroup: null));
            group3SubParams.Add(new TargetDisplayParameter(IDScreen: -1, PropertyName: "Height", IsParentGroup: false, IsMsg: false, PropName: TargetDisplayParameter.PropertyNames.Height, PropType: TargetDisplayParameter.PropertyTypes.Text, IsHeader: false, DispRect: genTxt, FilledMultiFields: null, FillFieldsGroup: null));
            group3Params.Add(new TargetDisplayParameter(-1, "COORDS", false, false, TargetDisplayParameter.PropertyNames.Coordinates, TargetDisplayParameter.PropertyTypes.Text, true, genTxt, group3SubParams, null));

            // Date-specific entries. TFT43P gets an eight-style combo and a two-row option, TFT70P
            // gets a four-style combo and the Anglo-Saxon format option, and any other resolution
            // adds neither.
            if (type == LordaLia.Drawing.DisplayRects.DisplayItem.DateMessage)
            {
                if (TFTDisplayEditor_7_inches.Properties.Settings.Default.Resolution == "TFT43P")
                {
                    // Each combo entry is BuildPreviewText(n) for style n, built now from the
                    // sample date and the names set above. Entry 0 is style 0, and so on up to
                    // entry 7.
                    group3Params.Add(new TargetDisplayParameter(-1, "DateText.Style", true, false, TargetDisplayParameter.PropertyNames.DateStyle,
                        TargetDisplayParameter.PropertyTypes.Combo, true, genTxt, null, null, new string[] { 
                        (genTxt as TFTDisplayEditor_7_inches.DisplayRects.Text.DateMsg).BuildPreviewText(0), 
                        (genTxt as TFTDisplayEditor_7_inches.DisplayRects.Text.DateMsg).BuildPreviewText(1), 
                        (genTxt as TFTDisplayEditor_7_inches.DisplayRects.Text.DateMsg).BuildPreviewText(2), 
                        (genTxt as TFTDisplayEditor_7_inches.DisplayRects.Text.DateMsg).BuildPreviewText(3), 
                        (genTxt as TFTDisplayEditor_7_inches.DisplayRects.Text.DateMsg).BuildPreviewText(4), 
                        (genTxt as TFTDisplayEditor_7_inches.DisplayRects.Text.DateMsg).BuildPreviewText(5), 
                        (genTxt as TFTDisplayEditor_7_inches.DisplayRects.Text.DateMsg).BuildPreviewText(6), 
                        (genTxt as TFTDisplayEditor_7_inches.DisplayRects.Text.DateMsg).BuildPreviewText(7) }));

                    group3Params.Add(new TargetDisplayParameter(-1, "SpanOn2Rows", false, false, TargetDisplayParameter.PropertyNames.SpanOnTwoRows,
                        TargetDisplayParameter.PropertyTypes.Combo, false, genTxt, null, null, new string[] { "False", "True" }));
                }
                else if (TFTDisplayEditor_7_inches.Properties.Settings.Default.Resolution == "TFT70P")
                {
                    // Only styles 0 to 3 are offered here, which covers the default style 3 set
                    // for this resolution.
                    group3Params.Add(new TargetDisplayParameter(-1, "DateText.Style", false, false, TargetDisplayParameter.PropertyNames.DateStyle,
                        TargetDisplayParameter.PropertyTypes.Combo, false, genTxt, null, null, new string[] { 
                        (genTxt as TFTDisplayEditor_7_inches.DisplayRects.Text.DateMsg).BuildPreviewText(0), 
                        (genTxt as TFTDisplayEditor_7_inches.DisplayRects.Text.DateMsg).BuildPreviewText(1), 
                        (genTxt as TFTDisplayEditor_7_inches.DisplayRects.Text.DateMsg).BuildPreviewText(2), 
                        (genTxt as TFTDisplayEditor_7_inches.DisplayRects.Text.DateMsg).BuildPreviewText(3)
                    }));

                    // The Anglo-Saxon date format is exposed only for TFT70P. TFT43P gets
                    // SpanOn2Rows instead.
                    group3Params.Add(new TargetDisplayParameter(-1, "UseAngloSaxonFormat", false, false, TargetDisplayParameter.PropertyNames.DateStyleUseAngloFmt,
                        TargetDisplayParameter.PropertyTypes.Combo, false, genTxt, null, null, new string[] { "False", "True" }));
                }
            }
            // Font and FontColor are DoubleClick entries and are added for every text type and
            // resolution.
            group3Params.Add(new TargetDisplayParameter(-1, "Font", false, false, TargetDisplayParameter.PropertyNames.Font, TargetDisplayParameter.PropertyTypes.DoubleClick, false, genTxt, null));
            group3Params.Add(new TargetDisplayParameter(-1, "FontColor", false, false, TargetDisplayParameter.PropertyNames.FontColor, TargetDisplayParameter.PropertyTypes.DoubleClick, false, genTxt, null));
            // Gradient, Shadow and Scrolling are added only on TFT70P. The strings given are the
            // combo choices.
            if (TFTDisplayEditor_7_inches.Properties.Settings.Default.Resolution == "TFT70P")
            {
                group3Params.Add(new TargetDisplayParameter(-1, "Gradient", false, false, TargetDisplayParameter.PropertyNames.UseGradient,
                        TargetDisplayParameter.PropertyTypes.Combo, false, genTxt, null, null, new string[] { "False", "True" }));
                group3Params.Add(new TargetDisplayParameter(-1, "Shadow", false, false, TargetDisplayParameter.PropertyNames.UseShadow,
                        TargetDisplayParameter.PropertyTypes.Combo, false, genTxt, null, null, new string[] { "False", "True" }));
                group3Params.Add(new TargetDisplayParameter(-1, "Scrolling", false, false, TargetDisplayParameter.PropertyNames.Scrolling,
                        TargetDisplayParameter.PropertyTypes.Combo, false, genTxt, null, null, new string[] { "None", "Vertical", "Horizontal" }));
            }
            // Every text item gets an alignment combo with the three choices Left, Center and
            // Right.
            group3Params.Add(new TargetDisplayParameter(IDScreen: -1, PropertyName: "TextAlignment", IsParentGroup: false, IsMsg: false, PropName: TargetDisplayParameter.PropertyNames.TextAlignment,
                PropType: TargetDisplayParameter.PropertyTypes.Combo, IsHeader: false, DispRect: genTxt, FilledMultiFields: null, FillFieldsGroup: null, MemberValues: new string[] { "Left", "Center", "Right" }));

            // Last come the content entries, which depend on type. Dates get month names, plus
            // weekday names on TFT43P. Multi-text types get one row per text, floor and comfort
            // texts get a spinner, and everything else gets one multi-line text.
            if (type == LordaLia.Drawing.DisplayRects.DisplayItem.DateMessage)
            {
                List<TargetDisplayParameter> subTargetParams = null;
                if (TFTDisplayEditor_7_inches.Properties.Settings.Default.Resolution == "TFT43P")
                {
                    // The loop index is passed as IDScreen, so row i edits weekday slot i,
                    // starting with Sunday at 0.
                    string[] strWeekdaysID = new string[] { "WeekdayText.Sunday", "WeekdayText.Monday", "WeekdayText.Tuesday", "WeekdayText.Wednesday", "WeekdayText.Thursday", "WeekdayText.Friday", "WeekdayText.Saturday" };
                    subTargetParams = new List<TargetDisplayParameter>(7);
                    for (int i = 0; i < 7; i++)
                        subTargetParams.Add(new TargetDisplayParameter(i, strWeekdaysID[i], false, false, TargetDisplayParameter.PropertyNames.PreviewText, TargetDisplayParameter.PropertyTypes.Text, false, genTxt, null));
                    group3Params.Add(new TargetDisplayParameter(-1, "WeekdaysText", false, false, TargetDisplayParameter.PropertyNames.WeekdaysText, TargetDisplayParameter.PropertyTypes.Text, true, genTxt, subTargetParams));
                }

                // Twelve rows with index 0 for January through 11 for December. These are added
                // for every resolution, unlike the weekday rows.
                string[] strMonthsID = new string[] { "DateText.January", "DateText.February", "DateText.March", "DateText.April", "DateText.May", "DateText.June", "DateText.July", "DateText.August", "DateText.September", "DateText.October", "DateText.November", "DateText.December" };
                subTargetParams = new List<TargetDisplayParameter>(12);
                for (int i = 0; i < 12; i++)
                    subTargetParams.Add(new TargetDisplayParameter(i, strMonthsID[i], false, false, TargetDisplayParameter.PropertyNames.PreviewText, TargetDisplayParameter.PropertyTypes.Text, false, genTxt, null));
                group3Params.Add(new TargetDisplayParameter(-1, "MonthsText", false, false, TargetDisplayParameter.PropertyNames.MonthsText, TargetDisplayParameter.PropertyTypes.Text, true, genTxt, subTargetParams));
            }
            else if (type == LordaLia.Drawing.DisplayRects.DisplayItem.LiftStateMessage || type == LordaLia.Drawing.DisplayRects.DisplayItem.WeekMessage)
            {
                // Messages are edited as multi-line text on TFT70P and as single-line text
                // otherwise.
                TargetDisplayParameter.PropertyTypes strProps = TargetDisplayParameter.PropertyTypes.Text;
                if (TFTDisplayEditor_7_inches.Properties.Settings.Default.Resolution == "TFT70P")
                    strProps = TargetDisplayParameter.PropertyTypes.TextMultiLine;
                // Each text gets one row with its index as IDScreen. Without caption keys every
                // row is captioned "PreviewText" with IsMsg true. With caption keys, row i uses
                // msgCaptionKeys[i] with IsMsg false, so that array needs at least texts.Length
                // entries or the loop throws IndexOutOfRangeException.
                List<TargetDisplayParameter> subTargetParams = new List<TargetDisplayParameter>(texts.Length);
                if (msgCaptionKeys == null)
                {
                    for (int i = 0; i < texts.Length; i++)
                        subTargetParams.Add(new TargetDisplayParameter(i, "PreviewText", false, true, TargetDisplayParameter.PropertyNames.PreviewText, strProps, false, genTxt, null));
                }
                else
                {
                    for (int i = 0; i < texts.Length; i++)
                        subTargetParams.Add(new TargetDisplayParameter(i, msgCaptionKeys[i], false, false, TargetDisplayParameter.PropertyNames.PreviewText, strProps, false, genTxt, null));
                }
                // The Messages header is bound to PreviewTextCount. LiftStateMessage rows use the
                // special foreground brush in bold, and WeekMessage rows use the enabled-row brush
                // at normal weight.
                group3Params.Add(new TargetDisplayParameter(-1, "Messages", false, false, TargetDisplayParameter.PropertyNames.PreviewTextCount, TargetDisplayParameter.PropertyTypes.Text,
                    true, genTxt, subTargetParams, false, null,
                    type == LordaLia.Drawing.DisplayRects.DisplayItem.LiftStateMessage ? new ParameterFontStyle(Global.GridSpecialRowForeBrush, System.Windows.FontWeights.Bold) : new ParameterFontStyle(Global.GridEnabledRowForeBrush, System.Windows.FontWeights.Normal)));
            }
            else if (type == LordaLia.Drawing.DisplayRects.DisplayItem.FloorMessage || type == LordaLia.Drawing.DisplayRects.DisplayItem.ComfortText)
            {
                genTxt.Tag = 0; //hack for applying im.PreviewText to PropertyNames.PreviewText wherein param.Idx is always 0  ;)
                // The spinner's member values are the "{ValidRange:}" marker followed by the
                // strings 0, 63 and 1.
                group3Params.Add(new TargetDisplayParameter(0, "PreviewText", false, false, TargetDisplayParameter.PropertyNames.PreviewText, TargetDisplayParameter.PropertyTypes.Spinner, false, genTxt, null, null, new string[] { "{ValidRange:}", "0", "63", "1" }));
            }
            else
            {
                // Any other text type gets a single multi-line PreviewText entry at index 0.
                group3Params.Add(new TargetDisplayParameter(0, "PreviewText", false, false, TargetDisplayParameter.PropertyNames.PreviewText, TargetDisplayParameter.PropertyTypes.TextMultiLine, false, genTxt, null));
            }

            // This flag is true only for a FloorMessage on TFT43P. It becomes the root's IsHeader,
            // the only case in this file where the root Used entry is marked as a header.
            bool isResolved = false;
            if ((TFTDisplayEditor_7_inches.Properties.Settings.Default.Resolution == "TFT43P" & type == LordaLia.Drawing.DisplayRects.DisplayItem.FloorMessage))
                isResolved = true;

            // The root entry is captioned with descKey, bound to the Used property, offers the
            // choices True and False, and holds all the entries gathered in group3Params as its
            // children.
            TargetDisplayParameter targetParam = new TargetDisplayParameter(IDScreen: -1, PropertyName: descKey, IsParentGroup: false, IsMsg: false, PropName: TargetDisplayParameter.PropertyNames.Used, PropType: TargetDisplayParameter.PropertyTypes.Combo, IsHeader: isResolved, DispRect: genTxt, FilledMultiFields: group3Params, FillFieldsGroup: null, MemberValues: new string[] { "True", "False" });

            // Links the root back to this screen group.
            targetParam.ParentScreen = this;
            // The handler forwards every change to m_SomeValueChanged, so m_SomeValueChanged must
            // be set before the user edits any value.
            targetParam.ValueChanged += new TargetDisplayParameter.ValueChangedDelegate((TargetDisplayParameter par) => { m_SomeValueChanged.Invoke(par); });
            // The same genTxt object is added to both the text list and the general display list,
            // so a change made through either list is seen in the other.
            m_TargetDisplayParameters.Add(targetParam);
            m_StandardTextRects.Add(genTxt);

            m_DisplayRects.Add(genTxt);
        }

        /// <summary>
        /// Builds an analogue clock image item in the same way as the text items. Its coordinate
        /// group has only Left and Top, and it adds a format combo and a style entry.
        /// </summary>
        public void AddAnalogueClockRect(Rectangle rect, bool isUsed, bool transparentBkground, string descKey, string styleName, DisplayRects.Image.AnalogueClock.Formats format)
        {

            // The style name and format are passed straight to the clock's constructor.
            DisplayRects.Image.AnalogueClock analClock = new DisplayRects.Image.AnalogueClock(false, isUsed, this.ScreenName, m_fileSectionPrefix, true, styleName, format);
            analClock.DisplayRect = rect;
            // The transparent colour is set through an indexed setter, here slot 0.
            analClock.set_TransparentColor(0, "[0,0,0]");
            analClock.Limits = new Rectangle(0, 0, Global.DISPLAY_WIDTH, Global.DISPLAY_HEIGHT);
            analClock.TransparentBackground = transparentBkground;

            List<TargetDisplayParameter> group3Params = new List<TargetDisplayParameter>(2);
            // Only Left and Top sub-parameters are created. No Width or Height entry is offered
            // for the clock.
            List<TargetDisplayParameter> group3SubParams = new List<TargetDisplayParameter>(4);
            group3SubParams.Add(new TargetDisplayParameter(IDScreen: -1, PropertyName: "Left", IsParentGroup: false, IsMsg: false, PropName: TargetDisplayParameter.PropertyNames.Left, PropType: TargetDisplayParameter.PropertyTypes.Text, IsHeader: false, DispRect: analClock, FilledMultiFields: null, FillFieldsGroup: null));
            group3SubParams.Add(new TargetDisplayParameter(IDScreen: -1, PropertyName: "Top", IsParentGroup: false, IsMsg: false, PropName: TargetDisplayParameter.PropertyNames.Top, PropType: TargetDisplayParameter.PropertyTypes.Text, IsHeader: false, DispRect: analClock, FilledMultiFields: null, FillFieldsGroup: null));
            group3Params.Add(new TargetDisplayParameter(-1, "COORDS", false, false, TargetDisplayParameter.PropertyNames.Coordinates, TargetDisplayParameter.PropertyTypes.Text, true, analClock, group3SubParams, null));
            // The two format choices are listed with their sizes. Their position in the list gives
            // the combo index.
            group3Params.Add(new TargetDisplayParameter(IDScreen: -1, PropertyName: "AnalogueClockFormat", IsParentGroup: false, IsMsg: false, PropName: TargetDisplayParameter.PropertyNames.AnalogueClockFormat,
                PropType: TargetDisplayParameter.PropertyTypes.Combo, IsHeader: false, DispRect: analClock, FilledMultiFields: null, FillFieldsGroup: null, MemberValues: new string[] { "Small (150x150)", "Big (200x200)" }));
            // The clock style is picked through a DoubleClick entry rather than a combo.
            group3Params.Add(new TargetDisplayParameter(IDScreen: -1, PropertyName: "AnalogueClockStyle", IsParentGroup: false, IsMsg: false, PropName: TargetDisplayParameter.PropertyNames.AnalogueClockStyle, PropType: TargetDisplayParameter.PropertyTypes.DoubleClick, IsHeader: false, DispRect: analClock, FilledMultiFields: null, FillFieldsGroup: null));
            // Unlike the text case, the root here is never marked as a header.
            TargetDisplayParameter targetParam = new TargetDisplayParameter(IDScreen: -1, PropertyName: descKey, IsParentGroup: false, IsMsg: false, PropName: TargetDisplayParameter.PropertyNames.Used, PropType: TargetDisplayParameter.PropertyTypes.Combo, IsHeader: false, DispRect: analClock, FilledMultiFields: group3Params, FillFieldsGroup: null, MemberValues: new string[] { "True", "False" });

            targetParam.ParentScreen = this;
            // Like the other items, the clock forwards each change to m_SomeValueChanged, so that
            // field must be set before any edit.
            targetParam.ValueChanged += new TargetDisplayParameter.ValueChangedDelegate((TargetDisplayParameter par) => { m_SomeValueChanged.Invoke(par); });
            m_TargetDisplayParameters.Add(targetParam);
            // Clocks go into the image list rather than the text list, and also into the general
            // display list.
            m_StandardImageRects.Add(analClock);

            // m_DisplayRects gets the same clock object that was added to the image list.
            m_DisplayRects.Add(analClock);
        }

        /// <summary>
        /// Builds the media play list item. It has Left and Top coordinates, a video format combo
        /// and ten media file slots under a MediaFiles header, and it is also stored in m_PlayList.
        /// </summary>
        public void AddPlayListRect(Rectangle rect, bool isUsed, bool transparentBkground, string descKey, DisplayRects.Image.PlayListDisplayRect.Formats format)
        {

            // The format argument is passed to the constructor, and the same setup as the clock
            // follows.
            DisplayRects.Image.PlayListDisplayRect playListItem = new DisplayRects.Image.PlayListDisplayRect(false, isUsed, this.ScreenName, m_fileSectionPrefix, true, format);
            playListItem.DisplayRect = rect;
            playListItem.set_TransparentColor(0, "[0,0,0]");
            playListItem.Limits = new Rectangle(0, 0, Global.DISPLAY_WIDTH, Global.DISPLAY_HEIGHT);
            playListItem.TransparentBackground = transparentBkground;

            List<TargetDisplayParameter> group3Params = new List<TargetDisplayParameter>(2);
            List<TargetDisplayParameter> group3SubParams = new List<TargetDisplayParameter>(4);
            group3SubParams.Add(new TargetDisplayParameter(IDScreen: -1, PropertyName: "Left", IsParentGroup: false, IsMsg: false, PropName: TargetDisplayParameter.PropertyNames.Left, PropType: TargetDisplayParameter.PropertyTypes.Text, IsHeader: false, DispRect: playListItem, FilledMultiFields: null, FillFieldsGroup: null));
            group3SubParams.Add(new TargetDisplayParameter(IDScreen: -1, PropertyName: "Top", IsParentGroup: false, IsMsg: false, PropName: TargetDisplayParameter.PropertyNames.Top, PropType: TargetDisplayParameter.PropertyTypes.Text, IsHeader: false, DispRect: playListItem, FilledMultiFields: null, FillFieldsGroup: null));
            group3Params.Add(new TargetDisplayParameter(-1, "COORDS", false, false, TargetDisplayParameter.PropertyNames.Coordinates, TargetDisplayParameter.PropertyTypes.Text, true, playListItem, group3SubParams, null));
            // Three video format choices, listed in order of size.
            group3Params.Add(new TargetDisplayParameter(IDScreen: -1, PropertyName: "VideoFormat", IsParentGroup: false, IsMsg: false, PropName: TargetDisplayParameter.PropertyNames.VideoFormat,
                PropType: TargetDisplayParameter.PropertyTypes.Combo, IsHeader: false, DispRect: playListItem, FilledMultiFields: null, FillFieldsGroup: null, MemberValues: new string[] { "Small (320x240)", "Medium (480x360)", "Big (640x480" }));

            // Ten fixed media slots indexed 0 to 9. Each has an empty caption, IsMsg true and a
            // DoubleClick editor bound to the MediaFile property.
            List<TargetDisplayParameter> subTargetParams = new List<TargetDisplayParameter>(10);
            for (int i = 0; i < 10; i++)
                subTargetParams.Add(new TargetDisplayParameter(i, "", false, true, TargetDisplayParameter.PropertyNames.MediaFile, TargetDisplayParameter.PropertyTypes.DoubleClick, false, playListItem, null));
            // The MediaFiles header is bound to NumMediaFiles and holds the ten slot rows as its
            // children.
            group3Params.Add(new TargetDisplayParameter(-1, "MediaFiles", false, false, TargetDisplayParameter.PropertyNames.NumMediaFiles, TargetDisplayParameter.PropertyTypes.Text, true, playListItem, subTargetParams));


            // The root Used entry for the play list, again with True and False as its choices.
            TargetDisplayParameter targetParam = new TargetDisplayParameter(IDScreen: -1, PropertyName: descKey, IsParentGroup: false, IsMsg: false, PropName: TargetDisplayParameter.PropertyNames.Used, PropType: TargetDisplayParameter.PropertyTypes.Combo, IsHeader: false, DispRect: playListItem, FilledMultiFields: group3Params, FillFieldsGroup: null, MemberValues: new string[] { "True", "False" });

            targetParam.ParentScreen = this;
            // Changes are forwarded to m_SomeValueChanged in the same way as for text and clock
            // items.
            targetParam.ValueChanged += new TargetDisplayParameter.ValueChangedDelegate((TargetDisplayParameter par) => { m_SomeValueChanged.Invoke(par); });
            m_TargetDisplayParameters.Add(targetParam);
            m_StandardImageRects.Add(playListItem);
            // m_PlayList keeps only the most recently added play list. An earlier one stays in the
            // image and display lists but is no longer referenced here.
            m_PlayList = playListItem;

            // The play list object is also added to the general display list.
            m_DisplayRects.Add(playListItem);
        }
        #endregion
    }
}
