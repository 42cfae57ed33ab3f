/*
 * Wraps one editable setting of a display screen as a WPF data-grid row. It converts between the
 * text the grid shows and a typed field on either a drawn screen element (DisplayRect) or the
 * device options object (DisplayOptions). Reading Value switches on PropertyName to format the
 * backing field. Writing Value sends the text to a per-property setter that parses it,
 * range-checks it or steps it, then redraws the selected screen. Parameters form a tree through
 * Details and Parent, and the root's ParentScreen is reached by walking up. Outside project
 * loading, each write compares the new text with a pre-write backup to record undo steps and raise
 * ValueChanged.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Interop;
using System.Windows.Media;
using System.Windows.Media.Imaging;

using LordaLia.Drawing.DisplayRects;


using TFTDisplayEditor_7_inches;
using TFTDisplayEditor_7_inches.DisplayRects;
using TFTDisplayEditor_7_inches.DisplayRects.Image;
using TFTDisplayEditor_7_inches.DisplayRects.Text;
using Timer = System.Threading.Timer;



namespace TFTDisplayEditor_7_inches
{
    /// <summary>
    /// Grid bindings follow the notifications raised here for Description, Value, ToggleImage,
    /// Details and ComboValues; most other properties are plain auto-properties that raise nothing
    /// when they change.
    /// </summary>
    public class TargetDisplayParameter : INotifyPropertyChanged
    {
        /// <summary>
        /// Assigned only by the constructor chain; the two shorter constructor paths always pass
        /// the normal enabled-row brush with normal weight.
        /// </summary>
        private ParameterFontStyle m_ParameterFontStyle;
        public ParameterFontStyle ParameterFontStyle { get { return m_ParameterFontStyle; } }


        public Thickness Margin { get; set; }

        public delegate void ValueChangedDelegate(TargetDisplayParameter par);
        /// <summary>
        /// Raised from the Value setter only after a change is detected. If this instance has no
        /// handler, the setter tries its Parent's event and then its grandparent's, so a handler on
        /// a group row also covers rows nested up to two levels below it.
        /// </summary>
        public event ValueChangedDelegate ValueChanged;

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Raises PropertyChanged with this instance as sender; it does nothing when no one is
        /// subscribed. Other code calls it with the literal names "Value", "Details",
        /// "Description", "ComboValues" and "ToggleImage".
        /// </summary>
        public  void OnPropertyChanged(PropertyChangedEventArgs e)
        {
	        if (this.PropertyChanged != null)
	        {
		        PropertyChanged(this, e);
	        }
        }

        /// <summary>
        /// Position of the item this row edits inside its backing element, for example the n-th
        /// image, playlist entry, preview text, weekday or month string. It is also the number
        /// appended to Description when AppendIndexToDescription is set.
        /// </summary>
        private int m_Index;
        public int Index { get { return m_Index; } }

        private TargetDisplayFieldsGroup m_ParentFieldsGroup;
        public TargetDisplayFieldsGroup ParentFieldGroup { get { return m_ParentFieldsGroup; } }

        /// <summary>
        /// Rows that belong to a fields group put their toggle icon on the right; all other rows
        /// put it on the left.
        /// </summary>
        public virtual HorizontalAlignment IconAlignment
        {
            get
            {
                if (m_ParentFieldsGroup != null)
                    return HorizontalAlignment.Right;
                return HorizontalAlignment.Left;
            }
        }

        /// <summary>
        /// Relative path of the expand/collapse icon; Expand and Collapse swap it between the two
        /// image files.
        /// </summary>
        private string m_ToggleImage = "../Images/expand.png";
	    /// <summary>
	    /// The getter builds a new BitmapImage from the stored relative path on every read. The
	    /// setter casts its argument to string, so it must receive a path, not an image, and it
	    /// notifies the grid so the icon is reloaded.
	    /// </summary>
	    public object ToggleImage
	    {
            get
            {
                return new BitmapImage(new Uri(m_ToggleImage, UriKind.Relative));
            }
		    set
		    {
                m_ToggleImage = (string)value;
			    OnPropertyChanged(new PropertyChangedEventArgs("ToggleImage"));
		    }
	    }

        public string Key { get; set; }

        public bool IsCustom { get; set; }

        public bool IsJustAdded { get; set; }

        public bool IsHidden { get; set; }

        public bool AppendIndexToDescription { get; set; }


        /// <summary>
        /// Grid caption built on each read. With a non-empty Key it starts from the localized text
        /// Global.Strings(Key); otherwise it falls back to a parenthesised index. The "Used" row of
        /// an element can also carry the element's FriendlyName.
        /// </summary>
        public string Description
        {
            get
            {
                String str = "";

                bool indexed = false;
                if (AppendIndexToDescription)
                    indexed = true;

                // Example: Key resolving to "Image", AppendIndexToDescription true, index 2 gives
                // "Image 2"; with the flag false it gives just "Image".
                if (Key != "") // give indexed, appended or not
                {
                    str = string.Format("{0}{1}",
                        Global.Strings(Key),
                        (indexed == true) ? string.Format(" {0}", m_Index) : "");
                    // The "Used" row of a background-image element also shows the target
                    // resolution, e.g. "Background (800x480)" for an 800 by 480 target.
                    if (PropertyName == PropertyNames.Used && m_RelatedDisplayRect is BackgroundImageDisplayRect)
                        str = string.Format("{0} ({1}x{2})", str, Global.TargetDisplayResolution.Width, Global.TargetDisplayResolution.Height)
                    ;
                }
                else
                {
                    // Without a Key the caption is only the index in parentheses plus a trailing
                    // space, e.g. "(3) " for index 3, or "() " when the index is not appended.
                    str = string.Format("({0}) ",
                        (indexed == true) ? string.Format("{0}", m_Index) : "");
                }

                // if necessary, append name from DisplayRect.FriendlyName
                if (PropertyName == PropertyNames.Used && m_RelatedDisplayRect != null)
                {
                    String friendlyName = null;

                    // FriendlyName is read through reflection, so any element type that has a
                    // public FriendlyName property contributes it; types without one, or with a
                    // null or empty name, leave the caption unchanged.
                    Type type = m_RelatedDisplayRect.GetType();
                    System.Reflection.PropertyInfo propertyInfo = type.GetProperty("FriendlyName");
                    if (propertyInfo != null)
                        friendlyName = ((string)propertyInfo.GetValue(m_RelatedDisplayRect, null));

                    if (friendlyName != null && friendlyName != "")
                        str = string.Format("{0} ({1})", str, friendlyName);
                }

                return str;
            }

            set
            {
                // Writing the sentinel "{REFRESH}" only makes the grid re-read the computed
                // caption; any other text is ignored because the caption is derived, never stored.
                if (value == "{REFRESH}")
                    OnPropertyChanged(new PropertyChangedEventArgs("Description"));
            }
        }

        /// <summary>
        /// Selects which backing field Value reads and writes. Uninitialized is -1 and the rest
        /// count up from Used = 0. WeekdaysText and MonthsText have no case of their own in Value;
        /// they mark parent rows whose children hold the individual strings. FieldsGroup and Remove
        /// have no case in Value either, so they read as empty.
        /// </summary>
        public enum PropertyNames { 
            Uninitialized=-1,
            Used=0, Left, Top, Width, Height, 
            Image, MediaFile, PreviewText, PreviewTextCount, 
            TextAlignment, LinkToFloor, SlideShowInterval,
            AnimationMode, AnimationSpeed, NumFramesUp, NumFramesDown, NumStaticImages,
            NumMediaFiles,
            DateStyle, DateStyleUseAngloFmt,
            Font, FontColor, UseGradient, UseShadow,
            Scrolling,
            WeekdaysText, MonthsText,
            WorkingMode, TargetLanguage, TargetLanguage2, AutoTurnOff, LightLevel, 
            StandByLevel, AntiBounceTime, 
            GongType, GongVolume, SynthVolume, ScrSaverActivationTime, ScrSaverDuration,
            ContactType, PhasingFloor,
            BackgroundColor, DefaultBackgroundActivationTime, DefaultBackgroundDuration,
            SpanOnTwoRows, 
            MenuLanguage, SynthLanguage,
            Coordinates, AnalogueClockFormat, VideoFormat, AnalogueClockStyle, TwoStateEnabled,
            FieldsGroup, Remove
        };
        public PropertyNames PropertyName { get; set; }

        /// <summary>
        /// Kind of editor the row uses. Spinner rows are stepped with the "++" and "--" strings
        /// handled by the step setters below.
        /// </summary>
        public enum PropertyTypes { Text, TextMultiLine, Combo, Spinner, DoubleClick };
        public PropertyTypes PropertyType { get; set; }

        public bool IsReadOnly { get; set; }
        public bool IsWritable { get { return !IsReadOnly; } }
        

        /// <summary>
        /// The expand icon appears only when the row has at least one child parameter; a null or
        /// empty Details hides it.
        /// </summary>
        public virtual Visibility ToggleIconVisibility
        {
            get
            {
                if (Details != null && Details.Count > 0)
                {
                    return Visibility.Visible;
                }
                else
                {
                    return Visibility.Collapsed;
                }
            }
        }

        /// <summary>
        /// Combo entries passed to the constructor. For most combo properties the getter indexes
        /// this list with the enum value, and the setter turns the chosen entry back into an enum
        /// through IndexOf, so the list order must match the enum order.
        /// </summary>
        public List<String> ComboValues { get; set; }

        public enum SpinValueParameters { Minimum, Maximum, Step };
        /// <summary>
        /// Minimum, maximum and step for spinner or range-checked rows, filled only when the
        /// constructor receives the "{ValidRange:}" marker. Setters that index it require it to be
        /// present.
        /// </summary>
        public Dictionary<SpinValueParameters, int> ValidRange { get; set; }

        /// <summary>
        /// When true, the image and media-file getters shorten long paths to the first two
        /// segments, an ellipsis and the file name.
        /// </summary>
        public bool IsValueTruncated { get; set; }

        /// <summary>
        /// When true, the Value setter still writes and redraws but skips the undo record and the
        /// ValueChanged notification.
        /// </summary>
        private bool m_SkipValueChangedCheck = false;
        public bool SkipValueChangedCheck 
        {
            get { return m_SkipValueChangedCheck; }
            set { m_SkipValueChangedCheck = value; } 
        }


        /// <summary>
        /// When true, a "{REFRESH}" write keeps the previous backup instead of overwriting it with
        /// the current value. The refresh then counts as a change when the value differs from that
        /// backup, and ValueChanged fires.
        /// </summary>
        private bool m_ForceValueChangedCheck = false;
        public bool ForceValueChangedCheck
        {
            get { return m_ForceValueChangedCheck; }
            set { m_ForceValueChangedCheck = value; } 
        }


        /// <summary>
        /// Text of Value taken before the latest write, or at the last BackupValue call. The setter
        /// compares it with the new Value to decide whether anything changed, and it is the value
        /// handed to the undo record.
        /// </summary>
        private string _m_OldValue = "";

        public string BackuppedValue { get { return _m_OldValue; } }

        /// <summary>
        /// Takes a snapshot of the current display text, so that a later "{REFRESH}" with
        /// ForceValueChangedCheck can detect a change made behind the grid's back.
        /// </summary>
        public void BackupValue()
        {
            _m_OldValue = Value;
        }


        /// <summary>
        /// Only the DateStyle row of a date element does anything here. Each combo entry i is
        /// replaced with the date preview for style i, so the list shows current sample dates.
        /// ComboValues must already have one slot per style, because the loop only overwrites
        /// existing entries. Value is also re-raised because its text is one of those previews.
        /// </summary>
        public void UpdateComboValues()
        {
            if (PropertyName != PropertyNames.DateStyle || m_RelatedDisplayRect == null)
                return;

            for (short i = 0; i < ComboValues.Count; i++)
            {
                ComboValues[i] = ((DateMsg)m_RelatedDisplayRect).BuildPreviewText(i);
            }
            OnPropertyChanged(new PropertyChangedEventArgs("ComboValues"));
            OnPropertyChanged(new PropertyChangedEventArgs("Value"));
        }


        /// <summary>
        /// Element rectangle captured before a write; it is stored with PreviewText undo records so
        /// that undoing a text change can also restore the size the text produced.
        /// </summary>
        private System.Drawing.Rectangle _m_OldRect = System.Drawing.Rectangle.Empty;

        /// <summary>
        /// Set by the grid before it writes Value; only writes made while it is true are recorded
        /// for undo, and the setter clears it after recording.
        /// </summary>
        public bool IsEditingFromDataGrid { get; set; }


        /// <summary>
        /// String face of the backing field selected by PropertyName; the getter formats the field,
        /// and the setter parses, validates and stores the text, then redraws and records undo.
        /// </summary>
        public string Value
        {
            get
            {
                // Options-backed properties read m_RelatedOptionsGroup and element-backed ones
                // read m_RelatedDisplayRect. The casts assume the element type matches the
                // property, so a row must only be built with a PropertyName its element supports.
                switch (PropertyName)
                {                  
                    case PropertyNames.WorkingMode:
                        // Working mode and menu language go through Global mapping functions
                        // rather than using the enum value directly as the combo index.
                        return ComboValues[Global.WorkingModeToComboIndex(m_RelatedOptionsGroup.WorkingMode)];

                    case PropertyNames.TargetLanguage:
                        return ComboValues[(int)m_RelatedOptionsGroup.TargetLanguage];
                    case PropertyNames.TargetLanguage2:
                        return ComboValues[(int)m_RelatedOptionsGroup.TargetLanguage2];
                        
                    case PropertyNames.MenuLanguage:
                        return ComboValues[Global.LanguageToMenuLangComboIndex(m_RelatedOptionsGroup.MenuLanguage)];

                    case PropertyNames.SynthLanguage:
                        return ComboValues[(int)m_RelatedOptionsGroup.SynthLanguage];

                    case PropertyNames.AutoTurnOff:
                        return m_RelatedOptionsGroup.DisplayLight.AutoTurnOff_Seconds.ToString();

                    case PropertyNames.LightLevel:
                        return m_RelatedOptionsGroup.DisplayLight.Light_Level.ToString();

                    case PropertyNames.GongType:
                        return ComboValues[(int)m_RelatedOptionsGroup.Gong.GongType];

                    case PropertyNames.GongVolume:
                        return m_RelatedOptionsGroup.Gong.GongVolume.ToString();

                    case PropertyNames.SynthVolume:
                        return m_RelatedOptionsGroup.SynthVolume.ToString();

                    case PropertyNames.ContactType:
                        return ComboValues[(int)m_RelatedOptionsGroup.ContactType];

                    case PropertyNames.PhasingFloor:
                        return m_RelatedOptionsGroup.PhasingFloor.ToString();

                    case PropertyNames.StandByLevel:
                        return m_RelatedOptionsGroup.StandByLevel.ToString();

                    case PropertyNames.AntiBounceTime:
                        return m_RelatedOptionsGroup.AntiBounceTime.ToString();

                    case PropertyNames.Used:
                        return (m_RelatedDisplayRect.Used).ToString();

                    case PropertyNames.Left:
                        return (m_RelatedDisplayRect.Left).ToString();

                    case PropertyNames.Top:
                        return (m_RelatedDisplayRect.Top).ToString();

                    case PropertyNames.Width:
                        return (m_RelatedDisplayRect.Width).ToString();

                    case PropertyNames.Height:
                        return (m_RelatedDisplayRect.Height).ToString();

                    case PropertyNames.Coordinates:
                        // Example: Left 10, Top 20, Width 100, Height 50 gives "{10;20;100;50}";
                        // the doubled braces in the format string are literal braces.
                        return string.Format("{{{0};{1};{2};{3}}}", m_RelatedDisplayRect.Left, m_RelatedDisplayRect.Top,
                                                                          m_RelatedDisplayRect.Width, m_RelatedDisplayRect.Height);

                    case PropertyNames.BackgroundColor:
                        return ((BackgroundDisplayRect)m_RelatedDisplayRect).ColorDesc16;

                    case PropertyNames.LinkToFloor:
                        return ((BackgroundDisplayRect)m_RelatedDisplayRect).LinkToFloor.ToString();

                    case PropertyNames.SlideShowInterval:
                        return ((BackgroundDisplayRect)m_RelatedDisplayRect).SlideShowTime.ToString();

                    case PropertyNames.ScrSaverActivationTime:
                        return getScrSaverActivationTime();

                    case PropertyNames.ScrSaverDuration:
                        return getScrSaverDuration();

                    case PropertyNames.DefaultBackgroundActivationTime:
                        return ((DefaultUserBkGndImage)m_RelatedDisplayRect).ActivationTime.ToString();

                    case PropertyNames.DefaultBackgroundDuration:
                        return ((DefaultUserBkGndImage)m_RelatedDisplayRect).Duration.ToString();

                    case PropertyNames.AnimationMode:
                        return ComboValues[Global.AnimationModeEnumValueToComboIndex(((AnimatedImageDisplayRect)m_RelatedDisplayRect).AnimationType)];

                    case PropertyNames.AnimationSpeed:
                        return ((AnimatedImageDisplayRect)m_RelatedDisplayRect).AnimationSpeed.ToString();

                    case PropertyNames.NumFramesUp:
                        return ((AnimatedImageDisplayRect)m_RelatedDisplayRect).NumFramesUp.ToString();

                    case PropertyNames.NumFramesDown:
                        return ((AnimatedImageDisplayRect)m_RelatedDisplayRect).NumFramesDown.ToString();

                    case PropertyNames.NumStaticImages:
                        return ((AnimatedImageDisplayRect)m_RelatedDisplayRect).NumStaticImages.ToString();

                    case PropertyNames.DateStyle:
                        // Returns the preview text of the current style, the same strings
                        // UpdateComboValues writes into ComboValues, so the combo can match the
                        // selection by text.
                        return ((DateMsg)m_RelatedDisplayRect).BuildPreviewText(((DateMsg)m_RelatedDisplayRect).DateStyle);

                    case PropertyNames.DateStyleUseAngloFmt:
                        return ((DateMsg)m_RelatedDisplayRect).UseAngloSaxonFormat.ToString();

                    case PropertyNames.SpanOnTwoRows:
                        return ((DateMsg)m_RelatedDisplayRect).SplitOn2Rows.ToString();

                    case PropertyNames.Font:
                        return ((TextDisplayRect)m_RelatedDisplayRect).FontDescription;

                    case PropertyNames.FontColor:
                        return ((TextDisplayRect)m_RelatedDisplayRect).FontColorDescRGB;

                    case PropertyNames.UseGradient:
                        return ((TextDisplayRect)m_RelatedDisplayRect).UseGradient.ToString();

                    case PropertyNames.UseShadow:
                        return ((TextDisplayRect)m_RelatedDisplayRect).UseShadow.ToString();

                    case PropertyNames.TextAlignment:
                        return ((TextDisplayRect)m_RelatedDisplayRect).TextAlignment.ToString();

                    case PropertyNames.Scrolling:
                        // The Scrolling enum value is used directly as the index into ComboValues.
                        return ComboValues[(int)((TextDisplayRect)m_RelatedDisplayRect).Scrolling];

                    case PropertyNames.TwoStateEnabled:
                        return ((GenericTwoStateText)m_RelatedDisplayRect).IsTwoStateEnabled.ToString();

                    case PropertyNames.AnalogueClockFormat:
                        return ComboValues[(int)((AnalogueClock)m_RelatedDisplayRect).Format];

                    case PropertyNames.AnalogueClockStyle:
                        return ((AnalogueClock)m_RelatedDisplayRect).StyleName;

                    case PropertyNames.NumMediaFiles:
                        return ((PlayListDisplayRect)m_RelatedDisplayRect).NumMediaFiles.ToString();

                    case PropertyNames.VideoFormat:
                        return ComboValues[(int)((PlayListDisplayRect)m_RelatedDisplayRect).Format];

                    case PropertyNames.MediaFile:
                        return getMediaFilePath();

                    case PropertyNames.PreviewText:
                        return getPreviewText();

                    case PropertyNames.Image:
                        return getImagePath();

                    // Properties without a case, such as the group markers, show an empty cell.
                    default:
                        return "";
                }
            }

            // Besides real values the setter accepts two sentinels: "{REFRESH}" re-notifies the
            // grid and "{REFRESH_DETAILS}" re-notifies the child list. Both skip parsing and
            // redraw but still run the change check at the end.
            set
            {

                // By default a refresh also re-takes the backup, so the change check below finds
                // no difference and nothing is recorded or raised.
                if (value == "{REFRESH}")
                {
                    OnPropertyChanged(new PropertyChangedEventArgs("Value"));
                    if (!m_ForceValueChangedCheck) // otherwise keep backup value, as to let the validity check
                        _m_OldValue = Value;
                }
                else if (value == "{REFRESH_DETAILS}")
                {
                    // Makes the grid re-read Details after a parent rebuilt a sibling's child
                    // list. The backup is left as it was, so the change check below compares
                    // against the last backup.
                    OnPropertyChanged(new PropertyChangedEventArgs("Details"));
                }
                else
                {

                    // Backups are taken before dispatching, so the undo record holds the text and
                    // rectangle as they were before this write.
                    _m_OldValue = Value;
                    _m_OldRect = Rectangle.Empty;
                    if (RelatedDisplayRect != null)
                        _m_OldRect = RelatedDisplayRect.DisplayRect;

                    // Each case either assigns directly or delegates to a set* helper that applies
                    // range checks, side effects on the main window, or syncing with other
                    // screens.
                    switch (PropertyName)
                    {
                        case PropertyNames.WorkingMode:
                            setWorkingMode(value);
                            break;

                        case PropertyNames.TargetLanguage:
                            setTargetLanguage(value);
                            break;

                        case PropertyNames.TargetLanguage2:
                            setTargetLanguage2(value);
                            break;

                        case PropertyNames.MenuLanguage:
                            // A combo entry not found by IndexOf yields -1, which is then passed
                            // on to the mapping or cast.
                            m_RelatedOptionsGroup.MenuLanguage = Global.MenuLangComboIndexToLanguage(ComboValues.IndexOf(value));
                            break;

                        case PropertyNames.SynthLanguage:
                            m_RelatedOptionsGroup.SynthLanguage = (TargetLanguages)ComboValues.IndexOf(value);
                            break;

                        case PropertyNames.AutoTurnOff:
                            setAutoTurnOff(value);
                            break;

                        case PropertyNames.LightLevel:
                            setLightLevel(value);
                            break;

                        case PropertyNames.GongType:
                            m_RelatedOptionsGroup.Gong.GongType = (GongTypes)ComboValues.IndexOf(value);
                            break;

                        case PropertyNames.GongVolume:
                            setGongVolume(value);
                            break;

                        case PropertyNames.SynthVolume:
                            setSynthVolume(value);
                            break;

                        case PropertyNames.ContactType:
                            m_RelatedOptionsGroup.ContactType = (ContactTypes)ComboValues.IndexOf(value);
                            break;

                        case PropertyNames.PhasingFloor:
                            setPhasingFloor(value);
                            break;

                        case PropertyNames.StandByLevel:
                            setStandByLevel(value);
                            break;

                        case PropertyNames.AntiBounceTime:
                            setAntiBounceTime(value);
                            break;


                        case PropertyNames.Used:
                            // Global.ParseBool is given the current Used flag as its second
                            // argument, and the parsed result is assigned back.
                            if (m_RelatedDisplayRect != null)
                                m_RelatedDisplayRect.Used = Global.ParseBool(value, m_RelatedDisplayRect.Used);
                            break;

                        case PropertyNames.Left:
                            setLeft(value);
                            break;

                        case PropertyNames.Top:
                            setTop(value);
                            break;

                        case PropertyNames.Width:
                            setWidth(value);
                            break;

                        case PropertyNames.Height:
                            setHeight(value);
                            break;

                        case PropertyNames.LinkToFloor:
                            ((BackgroundDisplayRect)m_RelatedDisplayRect).LinkToFloor =
                                Global.ParseBool(value, m_RelatedDisplayRect.Used);
                            break;

                        case PropertyNames.SlideShowInterval:
                            setSlideShowInterval(value);
                            break;

                        case PropertyNames.ScrSaverActivationTime:
                            setScrSaverActivationTime(value);
                            break;

                        case PropertyNames.ScrSaverDuration:
                            setScrSaverDuration(value);
                            break;

                        case PropertyNames.DefaultBackgroundActivationTime:
                            setDefaultBackgroundActivationTime(value);
                            break;

                        case PropertyNames.DefaultBackgroundDuration:
                            setDefaultBackgroundDuration(value);
                            break;

                        case PropertyNames.AnimationMode:
                            setAnimationMode(value);
                            break;

                        case PropertyNames.AnimationSpeed:
                            setAnimationSpeed(value);
                            break;

                        case PropertyNames.NumFramesUp:
                            setNumFramesUp(value);
                            break;

                        case PropertyNames.NumFramesDown:
                            setNumFramesDown(value);
                            break;


                        case PropertyNames.DateStyle:
                            setDateStyle(value);
                            break;

                        // Boolean.Parse accepts only "True" or "False" (case-insensitive,
                        // surrounding whitespace allowed), which is what the matching getter
                        // produces through bool.ToString.
                        case PropertyNames.DateStyleUseAngloFmt:
                            ((DateMsg)m_RelatedDisplayRect).UseAngloSaxonFormat = Boolean.Parse(value);
                            break;

                        case PropertyNames.SpanOnTwoRows:
                            ((DateMsg)m_RelatedDisplayRect).SplitOn2Rows = Boolean.Parse(value);
                            break;

                        case PropertyNames.UseGradient:
                            ((TextDisplayRect)m_RelatedDisplayRect).UseGradient = Boolean.Parse(value);
                            break;

                        case PropertyNames.UseShadow:
                            ((TextDisplayRect)m_RelatedDisplayRect).UseShadow = Boolean.Parse(value);
                            break;

                        // Enum.Parse expects one of the TextAlignments member names, which is what
                        // the getter returns through ToString.
                        case PropertyNames.TextAlignment:
                            ((TextDisplayRect)m_RelatedDisplayRect).TextAlignment = (TextDisplayRect.TextAlignments)
                                Enum.Parse(typeof(TextDisplayRect.TextAlignments),value);
                            break;

                        case PropertyNames.Scrolling:
                            ((TextDisplayRect)m_RelatedDisplayRect).Scrolling = 
                                (TextDisplayRect.ScrollingTypes)ComboValues.IndexOf(value);
                            break;

                        case PropertyNames.TwoStateEnabled:
                            ((GenericTwoStateText)m_RelatedDisplayRect).IsTwoStateEnabled = Boolean.Parse(value);
                            break;

                        case PropertyNames.PreviewText:
                            setPreviewText(value);
                            break;

                        case PropertyNames.AnalogueClockFormat:
                            ((AnalogueClock)m_RelatedDisplayRect).Format = (AnalogueClock.Formats)ComboValues.IndexOf(value);
                            break;

                        case PropertyNames.AnalogueClockStyle:
                            ((AnalogueClock)m_RelatedDisplayRect).StyleName = value;
                            break;

                        case PropertyNames.VideoFormat:
                            ((PlayListDisplayRect)m_RelatedDisplayRect).Format = 
                                (PlayListDisplayRect.Formats)ComboValues.IndexOf(value);
                            break;

                        case PropertyNames.MediaFile:
                            setMediaFile(value);
                            break;

                        case PropertyNames.Image:
                            setImage(value);
                            break;
                    }


                    // Redraws after each real write, but not while a project is loading, when many
                    // parameters are set in a row.
                    if (!Global.AppMainWindow.IsLoadingProject)
                        Global.AppMainWindow.RedrawSelectedScreen();
                }

                // undo/redo action backup
                if (Global.AppMainWindow.IsLoadingProject)
                    return;

                // A change is detected by comparing the freshly read Value with the backup. A
                // write that parses to the same stored value, or one clamped back to the old one,
                // records nothing and raises nothing.
                if (!m_SkipValueChangedCheck && Value != _m_OldValue)
                {
                    var _Me = this;
                    if (this.IsEditingFromDataGrid)
                    {
                        // Preview-text edits can resize the element, so their undo record also
                        // carries the index and the pre-edit rectangle (PreviewTextAndRect). Every
                        // other property stores only the old text.
                        if (PropertyName != PropertyNames.PreviewText)
                        {
                            Global.AppMainWindow.UndoRedoBackupAction(this,_m_OldValue);
                        }
                        else
                        {
                            Global.AppMainWindow.UndoRedoBackupAction(this,new PreviewTextAndRect(m_Index, _m_OldValue, _m_OldRect));
                        }
                        // Reset so that a later write made from code, not from the grid, is not
                        // recorded as a user edit.
                        this.IsEditingFromDataGrid = false;
                    }

                    // Only the first handler found is raised, checked in order: this row, then its
                    // parent, then its grandparent.
                    if (ValueChanged != null)
                        ValueChanged(_Me);
                    else if (Parent != null)
                    {
                        if (Parent.ValueChanged != null)
                            Parent.ValueChanged(_Me);
                        else if (Parent.Parent != null && Parent.Parent.ValueChanged != null)
                            Parent.Parent.ValueChanged(_Me);
                    }

                }
            }
        }


        // Value logic methods

        private string getScrSaverActivationTime()
        {
            // With the "TFT43P" resolution setting, the screen-saver times live on the options
            // object; with every other setting they live on the ScreenSaver element, so the row
            // must be built with the matching backing object.
            if (Properties.Settings.Default.Resolution == "TFT43P") // WD2430
                return m_RelatedOptionsGroup.ScreenSaverActivationTime.ToString();
            else // T27W-1.1 - TFT60P
                return ((ScreenSaver)m_RelatedDisplayRect).ActivationTimeSec.ToString();
        }


        private string getScrSaverDuration()
        {
            if (Properties.Settings.Default.Resolution == "TFT43P") // WD2430
                return m_RelatedOptionsGroup.ScreenSaverDuration.ToString();
            else // T27W-1.1 - TFT60P
                return ((ScreenSaver)m_RelatedDisplayRect).DurationTimeSec.ToString();
        }


        /// <summary>
        /// Reads the playlist entry at Index and converts forward slashes to backslashes, so the
        /// path can be split on the platform separator.
        /// </summary>
        private string getMediaFilePath()
        {
            
                String ret = ((PlayListDisplayRect)m_RelatedDisplayRect).PlayList[this.Index];
                ret = ret.Replace('/', '\\');
                if (IsValueTruncated)
                {
                    // Example: "C:\media\clips\intro.mp4" splits into four parts and becomes
                    // "C:\media\...\intro.mp4"; "C:\a\b.mp4" has only three parts and is returned
                    // whole.
                    var parts = ret.Split(System.IO.Path.DirectorySeparatorChar);
                    if (parts.Length <= 3)
                        return ret;

                    return string.Format(@"{0}\{1}\...\{2}", parts[0], parts[1],
                                                                    System.IO.Path.GetFileName(ret));
                }
                return ret;
        }


        /// <summary>
        /// The text source depends on the row's place in the tree. Children of a weekdays or months
        /// row read the date element's strings at Index. Floor and floor-description messages read
        /// the global floor table at the element's Tag. All other rows read the element's preview
        /// text at Index.
        /// </summary>
        private string getPreviewText()
        {
            if (Parent != null && Parent.PropertyName == PropertyNames.WeekdaysText)
                return ((DateMsg)m_RelatedDisplayRect).get_WeekdayStrings(Index);
            else if (Parent != null && Parent.PropertyName == PropertyNames.MonthsText)
                return ((DateMsg)m_RelatedDisplayRect).get_MonthStrings(Index);
            else if (m_RelatedDisplayRect != null && m_RelatedDisplayRect.ItemName == LordaLia.Drawing.DisplayRects.DisplayItem.FloorMessage)
                return Global.FloorTable.Items[((GenericText)m_RelatedDisplayRect).Tag].FloorText;
            else if (m_RelatedDisplayRect != null && m_RelatedDisplayRect.ItemName == LordaLia.Drawing.DisplayRects.DisplayItem.FloorDecriptionMessage)
                return Global.FloorTable.Items[((GenericText)m_RelatedDisplayRect).Tag].FloorDescription;
            else
                return ((TextDisplayRect)m_RelatedDisplayRect).get_PreviewText(Index);
        }


        /// <summary>
        /// Translates the child's Index into a slot of the element's image list. Under a frames-up,
        /// frames-down or static-images parent, an animated element maps the index through its
        /// ImageIndexOf* helpers. Otherwise the index is used directly on an ImageDisplayRect2.
        /// </summary>
        private string getImagePath()
        {
            string ret = "";

            // Example: with Index 1 under a NumFramesUp parent, the path comes from
            // Images[ImageIndexOfFrameUp(1)], so frame rows keep their own numbering while sharing
            // one image list.
            if (Parent != null && Parent.PropertyName == PropertyNames.NumFramesUp)
            {
                AnimatedImageDisplayRect m_RelAnimatedRect = (AnimatedImageDisplayRect)m_RelatedDisplayRect;
                if (m_RelAnimatedRect != null)
                {
                    ret = m_RelAnimatedRect.Images[m_RelAnimatedRect.ImageIndexOfFrameUp(Index)];
                }
            }
            else if (Parent != null && Parent.PropertyName == PropertyNames.NumFramesDown)
            {
                AnimatedImageDisplayRect m_RelAnimatedRect = (AnimatedImageDisplayRect)m_RelatedDisplayRect;
                if (m_RelAnimatedRect != null)
                {
                    ret = m_RelAnimatedRect.Images[m_RelAnimatedRect.ImageIndexOfFrameDown(Index)];
                }
            }
            else if (Parent != null && Parent.PropertyName == PropertyNames.NumStaticImages)
            {
                if (m_RelatedDisplayRect is AnimatedImageDisplayRect)
                {
                    AnimatedImageDisplayRect m_RelAnimatedRect = (AnimatedImageDisplayRect)m_RelatedDisplayRect;
                    if (m_RelAnimatedRect != null)
                    {
                        ret = m_RelAnimatedRect.Images[m_RelAnimatedRect.ImageIndexOfStaticImage(Index)];
                    }
                }
                else
                    ret = ((ImageDisplayRect2)m_RelatedDisplayRect).Images[this.Index];
            }
            else
            {
                // Rows with no parent, or under a parent of another kind, address the image list
                // of an ImageDisplayRect2 directly by Index.
                ret = ((ImageDisplayRect2)m_RelatedDisplayRect).Images[this.Index];
            }

            // deal with slashes, to prevent distorted path representations
            ret = ret.Replace('/', '\\');

            // The same shortening as for media files: more than three path parts collapse to
            // "first\second\...\filename".
            if (IsValueTruncated)
            {
                var parts = ret.Split(System.IO.Path.DirectorySeparatorChar);
                if (parts.Length <= 3)
                    return ret;

                return string.Format(@"{0}\{1}\...\{2}", parts[0], parts[1],
                                                                System.IO.Path.GetFileName(ret));
            }
            return ret;

        }


        /// <summary>
        /// After the options object changes, the main window re-captions its service messages,
        /// which depend on the working mode.
        /// </summary>
        private void setWorkingMode(string value)
        {
            m_RelatedOptionsGroup.WorkingMode = Global.ComboIndexToWorkingMode(ComboValues.IndexOf(value));
            Global.AppMainWindow.UpdateServMsgCaptions();
        }


        /// <summary>
        /// Changing either target language makes the main window rebuild its synthesizer language
        /// columns.
        /// </summary>
        private void setTargetLanguage(string value)
        {
            m_RelatedOptionsGroup.TargetLanguage = (TargetLanguages)ComboValues.IndexOf(value);
            Global.AppMainWindow.UpdateSynthLanguageColumns();
        }


        private void setTargetLanguage2(string value)
        {
            m_RelatedOptionsGroup.TargetLanguage2 = (TargetLanguages)ComboValues.IndexOf(value);
            Global.AppMainWindow.UpdateSynthLanguageColumns();
        }


        /// <summary>
        /// Only the "TFT70P" and "TFT28P" resolution settings range-check the value against
        /// ValidRange. Every other setting stores Int32.Parse(value) directly, so there the text
        /// must be a plain integer.
        /// </summary>
        private void setAutoTurnOff(string value)
        {
            String correctedValue = "";

            if (Properties.Settings.Default.Resolution == "TFT70P" || Properties.Settings.Default.Resolution == "TFT28P") // C210
            {
                int intValue = Global.ParseInt(value, m_RelatedOptionsGroup.DisplayLight.AutoTurnOff_Seconds);
                // Global.CheckValue returns true when the value is in range; otherwise it supplies
                // correctedValue, where the literal "null" means no replacement is applied and the
                // stored value stays as it was.
                if (Global.CheckValue(intValue, ValidRange[SpinValueParameters.Minimum], ValidRange[SpinValueParameters.Maximum], ref correctedValue))
                    m_RelatedOptionsGroup.DisplayLight.AutoTurnOff_Seconds = intValue;
                else
                {
                    if (correctedValue != "null")
                        m_RelatedOptionsGroup.DisplayLight.AutoTurnOff_Seconds = Int32.Parse(correctedValue);
                }
            }
            else // WD2430, T27W-1.1 - TFT60P, T27W-wifi
                m_RelatedOptionsGroup.DisplayLight.AutoTurnOff_Seconds = Int32.Parse(value);
        }


        /// <summary>
        /// Spinner rows receive "++" or "--" rather than a number. Example with range 0..10 and
        /// step 1: level 5 plus "++" gives 6, level 10 plus "++" stays 10, and any other text
        /// leaves the level unchanged.
        /// </summary>
        private void setLightLevel(string value)
        {
            if (value == "++" && m_RelatedOptionsGroup.DisplayLight.Light_Level < ValidRange[SpinValueParameters.Maximum])
                m_RelatedOptionsGroup.DisplayLight.Light_Level += ValidRange[SpinValueParameters.Step];
            else if (value == "--" && m_RelatedOptionsGroup.DisplayLight.Light_Level > ValidRange[SpinValueParameters.Minimum])
                m_RelatedOptionsGroup.DisplayLight.Light_Level -= ValidRange[SpinValueParameters.Step];
        }


        /// <summary>
        /// GongVolume is a short, so the int step is cast before adding; the bounds test still
        /// compares against the int limits.
        /// </summary>
        private void setGongVolume(string value)
        {
            if (value == "++" && m_RelatedOptionsGroup.Gong.GongVolume < ValidRange[SpinValueParameters.Maximum])
                m_RelatedOptionsGroup.Gong.GongVolume += (short)ValidRange[SpinValueParameters.Step];
            else if (value == "--" && m_RelatedOptionsGroup.Gong.GongVolume > ValidRange[SpinValueParameters.Minimum])
                m_RelatedOptionsGroup.Gong.GongVolume -= (short)ValidRange[SpinValueParameters.Step];
        }


        private void setSynthVolume(string value)
        {
            if (value == "++" && m_RelatedOptionsGroup.SynthVolume < ValidRange[SpinValueParameters.Maximum])
                m_RelatedOptionsGroup.SynthVolume += (short)ValidRange[SpinValueParameters.Step];
            else if (value == "--" && m_RelatedOptionsGroup.SynthVolume > ValidRange[SpinValueParameters.Minimum])
                m_RelatedOptionsGroup.SynthVolume -= (short)ValidRange[SpinValueParameters.Step];
        }


        private void setPhasingFloor(string value)
        {
            if (value == "++" && m_RelatedOptionsGroup.PhasingFloor < ValidRange[SpinValueParameters.Maximum])
                m_RelatedOptionsGroup.PhasingFloor += (short)ValidRange[SpinValueParameters.Step];
            else if (value == "--" && m_RelatedOptionsGroup.PhasingFloor > ValidRange[SpinValueParameters.Minimum])
                m_RelatedOptionsGroup.PhasingFloor -= (short)ValidRange[SpinValueParameters.Step];
        }


        private void setStandByLevel(string value)
        {
            if (value == "++" && m_RelatedOptionsGroup.StandByLevel < ValidRange[SpinValueParameters.Maximum])
                m_RelatedOptionsGroup.StandByLevel += ValidRange[SpinValueParameters.Step];
            else if (value == "--" && m_RelatedOptionsGroup.StandByLevel > ValidRange[SpinValueParameters.Minimum])
                m_RelatedOptionsGroup.StandByLevel -= ValidRange[SpinValueParameters.Step];
        }


        private void setAntiBounceTime(string value)
        {
            if (value == "++" && m_RelatedOptionsGroup.AntiBounceTime < ValidRange[SpinValueParameters.Maximum])
                m_RelatedOptionsGroup.AntiBounceTime += ValidRange[SpinValueParameters.Step];
            else if (value == "--" && m_RelatedOptionsGroup.AntiBounceTime > ValidRange[SpinValueParameters.Minimum])
                m_RelatedOptionsGroup.AntiBounceTime -= ValidRange[SpinValueParameters.Step];
        }


        /// <summary>
        /// Parses the text, with the current Left as the second argument to Global.ParseInt. The
        /// element's own CheckLeft then either accepts the value or proposes a corrected one.
        /// </summary>
        private void setLeft(string value)
        {

            String correctedValue = "";
            int intValue = Global.ParseInt(value, m_RelatedDisplayRect.Left);

            // During an undo or redo restore the stored value is applied without CheckLeft, so the
            // earlier state is reproduced exactly.
            if (!Global.AppMainWindow.IsRestoringAction)
            {
                if (m_RelatedDisplayRect.CheckLeft(intValue, ref correctedValue))
                    m_RelatedDisplayRect.Left = intValue;
                else
                {
                    if (correctedValue != "null")
                        m_RelatedDisplayRect.Left = Int32.Parse(correctedValue);
                }
            }
            else
                m_RelatedDisplayRect.Left = intValue;
        }


        /// <summary>
        /// Same pattern as setLeft, using CheckTop; a restore bypasses the check.
        /// </summary>
        private void setTop(string value)
        {

            String correctedValue = "";
            int intValue = Global.ParseInt(value, m_RelatedDisplayRect.Top);

            if (!Global.AppMainWindow.IsRestoringAction)
            {
                if (m_RelatedDisplayRect.CheckTop(intValue, ref correctedValue))
                    m_RelatedDisplayRect.Top = intValue;
                else
                {
                    if (correctedValue != "null")
                        m_RelatedDisplayRect.Top = Int32.Parse(correctedValue);
                }
            }
            else
                m_RelatedDisplayRect.Top = intValue;
        }


        /// <summary>
        /// Same pattern as setLeft, using CheckWidth; a restore bypasses the check.
        /// </summary>
        private void setWidth(string value)
        {

            String correctedValue = "";
            int intValue = Global.ParseInt(value, m_RelatedDisplayRect.Width);

            if (!Global.AppMainWindow.IsRestoringAction)
            {
                if (m_RelatedDisplayRect.CheckWidth(intValue, ref correctedValue))
                    m_RelatedDisplayRect.Width = intValue;
                else
                {
                    if (correctedValue != "null")
                        m_RelatedDisplayRect.Width = Int32.Parse(correctedValue);
                }
            }
            else
                m_RelatedDisplayRect.Width = intValue;
        }


        /// <summary>
        /// Same pattern as setLeft, using CheckHeight; a restore bypasses the check.
        /// </summary>
        private void setHeight(string value)
        {

            String correctedValue = "";
            int intValue = Global.ParseInt(value, m_RelatedDisplayRect.Height);

            if (!Global.AppMainWindow.IsRestoringAction)
            {
                if (m_RelatedDisplayRect.CheckHeight(intValue, ref correctedValue))
                    m_RelatedDisplayRect.Height = intValue;
                else
                {
                    if (correctedValue != "null")
                        m_RelatedDisplayRect.Height = Int32.Parse(correctedValue);
                }
            }
            else
                m_RelatedDisplayRect.Height = intValue;
        }


        /// <summary>
        /// Validated against ValidRange, so slide-show rows must be built with the "{ValidRange:}"
        /// parameters.
        /// </summary>
        private void setSlideShowInterval(string value)
        {
            String correctedValue = "";
            int intValue = Global.ParseInt(value, ((BackgroundDisplayRect)m_RelatedDisplayRect).SlideShowTime);
            if (Global.CheckValue(intValue, ValidRange[SpinValueParameters.Minimum], 
                                            ValidRange[SpinValueParameters.Maximum], ref correctedValue))
                ((BackgroundDisplayRect)m_RelatedDisplayRect).SlideShowTime = intValue;
            else
            {
                if (correctedValue != "null")
                    ((BackgroundDisplayRect)m_RelatedDisplayRect).SlideShowTime = Int32.Parse(correctedValue);
            }
        }


        /// <summary>
        /// Follows the same split as getScrSaverActivationTime: options object for the "TFT43P"
        /// setting, ScreenSaver element otherwise, each range-checked against ValidRange.
        /// </summary>
        private void setScrSaverActivationTime(string value)
        {
            String correctedValue = "";
            if (Properties.Settings.Default.Resolution == "TFT43P") // WD2430
            {
                int intValue = Global.ParseInt(value, m_RelatedOptionsGroup.ScreenSaverActivationTime);
                if (Global.CheckValue(intValue, ValidRange[SpinValueParameters.Minimum],
                                                ValidRange[SpinValueParameters.Maximum], ref correctedValue))
                    m_RelatedOptionsGroup.ScreenSaverActivationTime = intValue;
                else
                {
                    if (correctedValue != "null")
                        m_RelatedOptionsGroup.ScreenSaverActivationTime = Int32.Parse(correctedValue);
                }

            }

            else // T27W-1.1 - TFT60P - T27W-wifi
            {
                int intValue = Global.ParseInt(value, ((ScreenSaver)m_RelatedDisplayRect).ActivationTimeSec);
                if (Global.CheckValue(intValue, ValidRange[SpinValueParameters.Minimum],
                                                ValidRange[SpinValueParameters.Maximum], ref correctedValue))
                    ((ScreenSaver)m_RelatedDisplayRect).ActivationTimeSec = intValue;
                else
                {
                    if (correctedValue != "null")
                        ((ScreenSaver)m_RelatedDisplayRect).ActivationTimeSec = Int32.Parse(correctedValue);
                }

            }
        }


        /// <summary>
        /// Mirror of setScrSaverActivationTime for the duration field.
        /// </summary>
        private void setScrSaverDuration(string value)
        {
            String correctedValue = "";
            if (Properties.Settings.Default.Resolution == "TFT43P") // WD2430
            {
                int intValue = Global.ParseInt(value, m_RelatedOptionsGroup.ScreenSaverDuration);
                if (Global.CheckValue(intValue, ValidRange[SpinValueParameters.Minimum],
                                                ValidRange[SpinValueParameters.Maximum], ref correctedValue))
                    m_RelatedOptionsGroup.ScreenSaverDuration = intValue;
                else
                {
                    if (correctedValue != "null")
                        m_RelatedOptionsGroup.ScreenSaverDuration = Int32.Parse(correctedValue);
                }
            }
            else // T27W-1.1 - TFT60P - T27W-wifi
            {
                int intValue = Global.ParseInt(value, ((ScreenSaver)m_RelatedDisplayRect).DurationTimeSec);
                if (Global.CheckValue(intValue, ValidRange[SpinValueParameters.Minimum],
                                                ValidRange[SpinValueParameters.Maximum], ref correctedValue))
                    ((ScreenSaver)m_RelatedDisplayRect).DurationTimeSec = intValue;
                else
                {
                    if (correctedValue != "null")
                        ((ScreenSaver)m_RelatedDisplayRect).DurationTimeSec = Int32.Parse(correctedValue);
                }
            }
        }


        /// <summary>
        /// Range-checked like the other timed values; the row must wrap a DefaultUserBkGndImage.
        /// </summary>
        private void setDefaultBackgroundActivationTime(string value)
        {
            String correctedValue = "";
            int intValue = Global.ParseInt(value, ((DefaultUserBkGndImage)m_RelatedDisplayRect).ActivationTime);
            if (Global.CheckValue(intValue, ValidRange[SpinValueParameters.Minimum], 
                                            ValidRange[SpinValueParameters.Maximum], ref correctedValue))
                ((DefaultUserBkGndImage)m_RelatedDisplayRect).ActivationTime = intValue;
            else
            {
                if (correctedValue != "null")
                    ((DefaultUserBkGndImage)m_RelatedDisplayRect).ActivationTime = Int32.Parse(correctedValue);
            }
        }


        /// <summary>
        /// Range-checked like setDefaultBackgroundActivationTime, for the duration field of the
        /// same element type.
        /// </summary>
        private void setDefaultBackgroundDuration(string value)
        {
            String correctedValue = "";
            int intValue = Global.ParseInt(value, ((DefaultUserBkGndImage)m_RelatedDisplayRect).Duration);
            if (Global.CheckValue(intValue, ValidRange[SpinValueParameters.Minimum], 
                                            ValidRange[SpinValueParameters.Maximum], ref correctedValue))
                ((DefaultUserBkGndImage)m_RelatedDisplayRect).Duration = intValue;
            else
            {
                if (correctedValue != "null")
                    ((DefaultUserBkGndImage)m_RelatedDisplayRect).Duration = Int32.Parse(correctedValue);
            }
        }


        /// <summary>
        /// Stores the mode chosen in the combo, mapped through Global. Under every resolution
        /// setting except "TFT70P" it then asks the main window to apply the new animation speed.
        /// </summary>
        private void setAnimationMode(string value)
        {
            ((AnimatedImageDisplayRect)m_RelatedDisplayRect).AnimationType = Global.AnimationModeComboIndexToEnumValue(ComboValues.IndexOf(value));
            // Speed is reset to a preset that depends on mode and resolution: "TFT28P" uses 300
            // for Fluid and 1200 otherwise, "TFT43P" uses 150 for Fluid and 500 otherwise. Other
            // settings keep the current speed.
            if (Properties.Settings.Default.Resolution != "TFT70P") // C210
            {
                AnimatedImageDisplayRect rect = (AnimatedImageDisplayRect)m_RelatedDisplayRect;
                switch (Properties.Settings.Default.Resolution)
                {
                    case "TFT28P":
                        if (rect.AnimationType == AnimatedImageDisplayRect.AnimationTypes.Fluid)
                            rect.AnimationSpeed = 300;
                        else
                            rect.AnimationSpeed = 1200;
                        break;

                    case "TFT43P":
                        if (rect.AnimationType == AnimatedImageDisplayRect.AnimationTypes.Fluid)
                            rect.AnimationSpeed = 150;
                        else
                            rect.AnimationSpeed = 500;
                        break;
                }
                
                Global.AppMainWindow.ChangeAnimationSpeed();
            }
        }


        /// <summary>
        /// After the range check the main window is asked to apply the new speed to its running
        /// preview.
        /// </summary>
        private void setAnimationSpeed(string value)
        {
            var correctedValue = "";
            var intValue = Global.ParseInt(value, ((AnimatedImageDisplayRect)m_RelatedDisplayRect).AnimationSpeed);
            if (Global.CheckValue(intValue, ValidRange[SpinValueParameters.Minimum], 
                                            ValidRange[SpinValueParameters.Maximum], ref correctedValue))
                ((AnimatedImageDisplayRect)m_RelatedDisplayRect).AnimationSpeed = intValue;
            else if (correctedValue != "null")
                ((AnimatedImageDisplayRect)m_RelatedDisplayRect).AnimationSpeed = Int32.Parse(correctedValue);

            ((MainWindow)System.Windows.Application.Current.MainWindow).ChangeAnimationSpeed();
        }


        // the following are particularly pernickety for dynamic changes to work, because
        // the number of child members involved may change depending of on value in parent.

        private void setNumFramesUp(string value)
        {
            // set RelatedDisplayRect value
            var correctedValue = "";
            // Clamps the frame count through ValidRange first, so the child rows are sized from
            // the value actually stored, not from the raw text.
            var intValue = Global.ParseInt(value, ((AnimatedImageDisplayRect)m_RelatedDisplayRect).NumFramesUp);
            if (Global.CheckValue(intValue, ValidRange[SpinValueParameters.Minimum], 
                                            ValidRange[SpinValueParameters.Maximum], ref correctedValue))
                ((AnimatedImageDisplayRect)m_RelatedDisplayRect).NumFramesUp = intValue;
            else if (correctedValue != "null")
                ((AnimatedImageDisplayRect)m_RelatedDisplayRect).NumFramesUp = Int32.Parse(correctedValue);

            // update local sub parameters
            var numFramesUp = ((AnimatedImageDisplayRect)m_RelatedDisplayRect).NumFramesUp;
            // Children are rebuilt only when the count changed. All existing frame rows are
            // discarded and recreated, and an equal count keeps the current rows untouched.
            if (Details == null || Details.Count != numFramesUp)
            {
                Details = new List<TargetDisplayParameter>(numFramesUp);
                for (int i = 0; i < numFramesUp; i++)
                {
                    // Each new child is an index-numbered image row over the same element; its
                    // getter maps Index through ImageIndexOfFrameUp because this row becomes its
                    // Parent.
                    Details.Add(new TargetDisplayParameter(i, "", false, true, PropertyNames.Image, PropertyTypes.DoubleClick,
                                                             false, m_RelatedDisplayRect, null, null));
                }
                if (Details != null)
                    Details.ForEach(par => par.Parent = this);
                // Sends the "{REFRESH_DETAILS}" sentinel to every row under this row's parent, so
                // the grid re-reads the new child list. This step needs Parent and Parent.Details
                // to be set.
                Parent.Details.ForEach(par => par.Value = "{REFRESH_DETAILS}");
            }
        }


        /// <summary>
        /// Same procedure as setNumFramesUp for the frames-down count and its child rows.
        /// </summary>
        private void setNumFramesDown(string value)
        {
            var correctedValue = "";
            var intValue = Global.ParseInt(value, ((AnimatedImageDisplayRect)m_RelatedDisplayRect).NumFramesDown);
            if (Global.CheckValue(intValue, ValidRange[SpinValueParameters.Minimum], 
                                            ValidRange[SpinValueParameters.Maximum], ref correctedValue))
                ((AnimatedImageDisplayRect)m_RelatedDisplayRect).NumFramesDown = intValue;
            else if (correctedValue != "null")
                ((AnimatedImageDisplayRect)m_RelatedDisplayRect).NumFramesDown = Int32.Parse(correctedValue);

            // update local sub parameters
            var numFramesDown = ((AnimatedImageDisplayRect)m_RelatedDisplayRect).NumFramesDown;
            if (Details == null || Details.Count != numFramesDown)
            {
                Details = new List<TargetDisplayParameter>(numFramesDown);
                for (int i = 0; i < numFramesDown; i++)
                {
                    Details.Add(new TargetDisplayParameter(i, "", false, true, PropertyNames.Image, PropertyTypes.DoubleClick,
                                                             false, m_RelatedDisplayRect, null, null));
                }
                if (Details != null)
                    Details.ForEach(par => par.Parent = this);
                Parent.Details.ForEach(par => par.Value = "{REFRESH_DETAILS}");
            }
        }


        /// <summary>
        /// Accepts either a numeric style or a preview string. CopyPropertiesFrom passes the
        /// number, and the grid passes the combo text, which is located in ComboValues.
        /// </summary>
        private void setDateStyle(string value)
        {
            short shortValue;
            if (!short.TryParse(value, out shortValue)) // not an integer value --> set as index
                ((DateMsg)m_RelatedDisplayRect).DateStyle = (short)ComboValues.IndexOf(value);
            else // set as short value
                ((DateMsg)m_RelatedDisplayRect).DateStyle = shortValue;
        }


        /// <summary>
        /// Stores an edited preview string in the place that matches the row, then mirrors it to
        /// other screens. Afterwards it refits the element's rectangle to the new text unless a
        /// floor message was stepped.
        /// </summary>
        private void setPreviewText(string value)
        {
            string correctedValue = value;

            // Weekday and month strings are written on the date element, then copied to the same
            // element type on other screens through the root row's ParentScreen.
            if (Parent != null && Parent.PropertyName == PropertyNames.WeekdaysText)
            {
                ((DateMsg)m_RelatedDisplayRect).set_WeekdayStrings(Index, correctedValue);
                this.BaseParameter.ParentScreen.SynchOtherScreensTextMessage(m_RelatedDisplayRect, PropertyNames.WeekdaysText, Index, correctedValue);
            }
            else if (Parent != null && Parent.PropertyName == PropertyNames.MonthsText)
            {
                ((DateMsg)m_RelatedDisplayRect).set_MonthStrings(Index, correctedValue);
                this.BaseParameter.ParentScreen.SynchOtherScreensTextMessage(m_RelatedDisplayRect, PropertyNames.MonthsText, Index, correctedValue);
            }
            else
            {

                if (m_RelatedDisplayRect != null)
                {
                    // For floor messages the text is not edited: "++" or "--" step the element's
                    // Tag through the floor table within ValidRange, and the shown text is looked
                    // up from the table.
                    if (m_RelatedDisplayRect.ItemName == LordaLia.Drawing.DisplayRects.DisplayItem.FloorMessage ||
                        m_RelatedDisplayRect.ItemName == LordaLia.Drawing.DisplayRects.DisplayItem.FloorDecriptionMessage)
                    {
                        // Nulling correctedValue here keeps the final AdjustRectToTextAndFont call
                        // from running for floor messages.
                        correctedValue = null;
                        var rect = (GenericText)m_RelatedDisplayRect;

                        // determine correct index
                        if (value == "++" && rect.Tag < ValidRange[SpinValueParameters.Maximum])
                            rect.Tag += ValidRange[SpinValueParameters.Step];
                        else if (value == "--" && rect.Tag > ValidRange[SpinValueParameters.Minimum])
                            rect.Tag -= ValidRange[SpinValueParameters.Step];

                        // set preview text
                        LordaLia.Drawing.DisplayRects.DisplayItem relatedMessage;
                        string floorFriendlyName = "";
                        // Floor-number and floor-description messages form a pair. Each shows one
                        // column of the same floor table entry and remembers the other message
                        // type and the other column's text.
                        if (rect.ItemName == DisplayItem.FloorMessage)
                        {
                            rect.set_PreviewText(Index, Global.FloorTable.Items[rect.Tag].FloorText);
                            relatedMessage = DisplayItem.FloorDecriptionMessage;
                            floorFriendlyName = Global.FloorTable.Items[rect.Tag].FloorDescription;
                        }
                        else // DisplayItem.FloorDecriptionMessage
                        {
                            rect.set_PreviewText(Index, Global.FloorTable.Items[rect.Tag].FloorDescription);
                            relatedMessage = DisplayItem.FloorMessage;
                            floorFriendlyName = Global.FloorTable.Items[rect.Tag].FloorText;
                        }

                        // With the "TFT70P" setting the paired message on the same screen is moved
                        // to the same Tag and given the matching text. The search uses First, so a
                        // screen without the partner throws, and the empty catch swallows that.
                        if (Properties.Settings.Default.Resolution == "TFT70P")
                        {
                            try
                            {
                                ((GenericText)BaseParameter.ParentScreen.TargetDisplayParameters.First(p => 
                                    p.RelatedDisplayRect != null && p.RelatedDisplayRect.ItemName == relatedMessage)
                                        .RelatedDisplayRect).Tag = rect.Tag;
                                ((GenericText)BaseParameter.ParentScreen.TargetDisplayParameters.First(p => 
                                    p.RelatedDisplayRect != null && p.RelatedDisplayRect.ItemName == relatedMessage)
                                        .RelatedDisplayRect).set_PreviewText(Index, floorFriendlyName);
                            }
                            catch (Exception)
                            {
                            }
                        }
                    }
                    else if (RelatedDisplayRect != null && RelatedDisplayRect.ItemName == DisplayItem.LiftStateMessage)
                    {
                        ((TextDisplayRect)m_RelatedDisplayRect).set_PreviewText(Index, correctedValue);
                        // Lift-state texts also update the screen's friendly name for that state
                        // and are mirrored to other screens through a separate sync method.
                        this.BaseParameter.ParentScreen.UpdateLiftStateFriendlyName(Index, correctedValue);
                        this.BaseParameter.ParentScreen.SynchOtherScreensStateMessage(Index, correctedValue);
                    }
                    else
                    {
                        ((TextDisplayRect)m_RelatedDisplayRect).set_PreviewText(Index, correctedValue);
                        // This path uses Parent.PropertyName, so a plain text row must have a
                        // Parent.
                        this.BaseParameter.ParentScreen.SynchOtherScreensTextMessage(m_RelatedDisplayRect, Parent.PropertyName, Index, correctedValue);
                    }
                }
            }

            // The rectangle is recaptured after the text changed but before the fit below, so it
            // matches what the Value setter later stores for undo.
            _m_OldRect = RelatedDisplayRect.DisplayRect;
            if (this.BaseParameter.ParentScreen != null && correctedValue != null)
                this.BaseParameter.ParentScreen.AdjustRectToTextAndFont(this);
        }


        /// <summary>
        /// Stores the path at this row's Index in the playlist, then lets the main window update
        /// its playlist buttons.
        /// </summary>
        private void setMediaFile(string value)
        {
            ((PlayListDisplayRect)m_RelatedDisplayRect).SetMediaFile(value, m_Index);
            Global.AppMainWindow.SynchPlaylistControlButtons();
        }


        /// <summary>
        /// LiftDir elements address one shared image list through the parent row's category (frames
        /// up, frames down or static images). Other image elements use Index as the slot directly.
        /// </summary>
        private void setImage(string value)
        {
            if (RelatedDisplayRect is LiftDir)
            {
                var rect = (LiftDir)RelatedDisplayRect;
                switch (Parent.PropertyName)
                {
                    case PropertyNames.NumFramesUp:
                        rect.set_Image((short)rect.ImageIndexOfFrameUp(this.m_Index), value);
                        break;
                    case PropertyNames.NumFramesDown:
                        rect.set_Image((short)rect.ImageIndexOfFrameDown(this.m_Index), value);
                        break;
                    case PropertyNames.NumStaticImages:
                        rect.set_Image((short)rect.ImageIndexOfStaticImage(this.m_Index), value);
                        break;
                }
            }
            else
            {
                ((ImageDisplayRect)m_RelatedDisplayRect).set_Image((short)m_Index, value);
                // Changing a user background image refreshes the floor table's image-index combos;
                // any exception from that refresh is swallowed so the image assignment stands.
                if (this.m_RelatedDisplayRect.ItemName == LordaLia.Drawing.DisplayRects.DisplayItem.UserBackground)
                {
                    try
                    {
                        Global.AppMainWindow.UpdateFloorTableImageIndexesCombos();
                    }
                    catch (Exception)
                    {
                        
                    }
                }
            }
        }

        /// <summary>
        /// Child rows shown in the row-details area. The constructor and the frame-count setters
        /// set each child's Parent to this row.
        /// </summary>
        public List<TargetDisplayParameter> Details { get; set; }
        public TargetDisplayParameter Parent { get; set; }

        /// <summary>
        /// Root of the tree, found by following Parent until it is null; a row without a parent is
        /// its own root. ParentScreen is read from this root.
        /// </summary>
        public TargetDisplayParameter BaseParameter
        {
            get
            {
                if (Parent == null)
                    return this;

                var tmp = Parent;
                while(tmp.Parent != null)
                    tmp = tmp.Parent;
                return tmp;
            }
        }
        /// <summary>
        /// Screen that owns the row tree; the code here reads it only through BaseParameter, so it
        /// matters on root rows.
        /// </summary>
        public ParametersGroup ParentScreen { get; set; }

        /// <summary>
        /// Path from root to this row. Example: for row C under B under A, the loop collects [C, B,
        /// A], and Reverse returns [A, B, C].
        /// </summary>
        public List<TargetDisplayParameter> ParametersTree
        { 
            get
            {
                var retList = new List<TargetDisplayParameter>();
                retList.Add(this);
                if (Parent == null)
                    return retList;
                var tmp = Parent;
                while (tmp != null)
                {
                    retList.Add(tmp);
                    tmp = tmp.Parent;
                }
                retList.Reverse();
                return retList;
            }
        }
        
        /// <summary>
        /// Set only by the constructor. Exactly one of this and m_RelatedOptionsGroup is non-null
        /// when the constructor receives a DisplayRect or a DisplayOptions object.
        /// </summary>
        private DisplayRect m_RelatedDisplayRect;
        public DisplayRect RelatedDisplayRect { get { return m_RelatedDisplayRect; } }

        private DisplayOptions m_RelatedOptionsGroup;
        public DisplayOptions RelatedOptionsGroup {  get { return m_RelatedOptionsGroup; } }


        /// <summary>
        /// Grid and row hosting this parameter; the visibility, expansion and tooltip methods act
        /// on RelatedGridRow and do nothing, or fail, without it.
        /// </summary>
        public System.Windows.Controls.DataGrid RelatedGrid { get; set; }
        public System.Windows.Controls.DataGridRow RelatedGridRow { get; set; }


        /// <summary>
        /// Convenience overload: isCustom false and the default enabled-row font style.
        /// </summary>
        public TargetDisplayParameter(int index, string key, bool isHidden, bool appendIndexToDescription, 
                                      PropertyNames propertyName, PropertyTypes propertyType, bool isReadOnly, 
                                      IExportableGroup relatedRect, List<TargetDisplayParameter> details,
                                      TargetDisplayFieldsGroup parentFieldsGroup,
                                      params string[] parameters)
            : this(index, key, isHidden, appendIndexToDescription, propertyName, propertyType, isReadOnly, 
                   relatedRect, details, false, parentFieldsGroup,
                   new ParameterFontStyle(Global.GridEnabledRowForeBrush, FontWeights.Normal),
                   parameters)
        {
        }


        // Child rows belong to no fields group.
        public TargetDisplayParameter(int index, string key, bool isHidden, bool appendIndexToDescription, 
                                      PropertyNames propertyName, PropertyTypes propertyType, bool isReadOnly, 
                                      IExportableGroup relatedRect, List<TargetDisplayParameter> details = null)
            : this(index, key, isHidden, appendIndexToDescription, propertyName, propertyType, isReadOnly, 
                   relatedRect, details, (TargetDisplayFieldsGroup)null)
        {
        }


        /// <summary>
        /// Same as the first overload but typed to DisplayRect; it casts to IExportableGroup and
        /// forwards the positional arguments unchanged.
        /// </summary>
        public TargetDisplayParameter(int IDScreen, string PropertyName, bool IsParentGroup, bool IsMsg, 
                                      PropertyNames PropName, PropertyTypes PropType, bool IsHeader, 
                                      DisplayRect DispRect, List<TargetDisplayParameter> FilledMultiFields,
                                      TargetDisplayFieldsGroup FillFieldsGroup,
                                      params string[] MemberValues)
            : this(IDScreen, PropertyName, IsParentGroup, IsMsg, PropName, PropType, IsHeader, 
                   (IExportableGroup)DispRect, FilledMultiFields, FillFieldsGroup, MemberValues)
        {
        }


        /// <summary>
        /// Adds the isCustom flag and applies the default enabled-row font style.
        /// </summary>
        public TargetDisplayParameter(int index, string key, bool isHidden, bool appendIndexToDescription, 
                                      PropertyNames propertyName, PropertyTypes propertyType, bool isReadOnly, 
                                      IExportableGroup relatedRect, List<TargetDisplayParameter> details, 
                                      bool isCustom,
                                      TargetDisplayFieldsGroup parentFieldsGroup,
                                      params string[] parameters)
            : this(index, key, isHidden, appendIndexToDescription, propertyName, propertyType, isReadOnly, 
                   relatedRect, details, isCustom, parentFieldsGroup,
                   new ParameterFontStyle(Global.GridEnabledRowForeBrush, FontWeights.Normal),
                   parameters)
        {
        }


        /// <summary>
        /// Every other constructor ends here. It copies the flags, links the backing object,
        /// interprets the trailing strings, adopts the child rows and registers with the fields
        /// group.
        /// </summary>
        public TargetDisplayParameter(int index, string key, bool isHidden, bool appendIndexToDescription, 
                                      PropertyNames propertyName, PropertyTypes propertyType, bool isReadOnly, 
                                      IExportableGroup relatedRect, List<TargetDisplayParameter> details,
                                      bool isCustom,
                                      TargetDisplayFieldsGroup parentFieldsGroup,
                                      ParameterFontStyle fontStyle,
                                      params string[] parameters)
        {
            this.m_Index = index;
            m_ParameterFontStyle = fontStyle;

            this.IsValueTruncated = false;
            this.PropertyName = propertyName;
            this.PropertyType = propertyType;
            this.Key = key;
            this.AppendIndexToDescription = appendIndexToDescription;
            this.IsReadOnly = isReadOnly;
            this.IsCustom = isCustom;
            this.IsHidden = isHidden;

            // dichotomic relation
            this.m_RelatedDisplayRect = null;
            this.m_RelatedOptionsGroup = null;
            // A DisplayRect gets a back-reference to this row. Because every row built over the
            // same element overwrites it, the element keeps pointing to the most recently
            // constructed one, for example the last frame child added by setNumFramesUp.
            if (relatedRect is DisplayRect)
            {
                this.m_RelatedDisplayRect = relatedRect as DisplayRect;
                m_RelatedDisplayRect.WrappingDisplayParameter = this;
            }
            else
                this.m_RelatedOptionsGroup = relatedRect as DisplayOptions;

            
            this.ComboValues = null;
            this.ValidRange = null;
            // Trailing strings mean either a range or combo entries, never both. Example:
            // {"{ValidRange:}", "0", "10", "1"} gives minimum 0, maximum 10 and step 1, and the
            // three numbers must parse as integers.
            if (parameters != null && parameters.Count() > 0)
            {
                if (parameters[0] == "{ValidRange:}")
                {
                    this.ValidRange = new Dictionary<SpinValueParameters, int>(3);
                    this.ValidRange.Add(SpinValueParameters.Minimum, Int32.Parse(parameters[1]));
                    this.ValidRange.Add(SpinValueParameters.Maximum, Int32.Parse(parameters[2]));
                    this.ValidRange.Add(SpinValueParameters.Step, Int32.Parse(parameters[3]));
                }
                else
                    this.ComboValues = new List<string>(parameters);
            }

            this.Details = null;
            // The child list is copied, so later changes to the caller's list do not affect this
            // row, while the child objects themselves are shared and re-parented here.
            if (details != null)
                this.Details = new List<TargetDisplayParameter>(details);
            if (Details != null)
                Details.ForEach(par => par.Parent = this);

            // Registration through AddChild happens last, once the row is fully initialized.
            m_ParentFieldsGroup = parentFieldsGroup;
            if (m_ParentFieldsGroup != null)
                m_ParentFieldsGroup.AddChild(this);
        }


        /// <summary>
        /// Copies this row and its children. When no element is passed and this row has one, the
        /// element is deep-copied once and the same copy is handed to every child, so the copied
        /// tree shares one element as the original does.
        /// </summary>
        public TargetDisplayParameter DeepCopy(DisplayRect relatedRect)
        {
            if (relatedRect == null && m_RelatedDisplayRect != null)
                relatedRect = m_RelatedDisplayRect.DeepCopy();

            List<TargetDisplayParameter> details = null;
            if (Details != null)
            {
                details = new List<TargetDisplayParameter>(Details.Count);
                foreach (var detail in Details)
                {
                    // Children are copied with the already-chosen element, not with their own.
                    details.Add(detail.DeepCopy(relatedRect));
                }
            }

            // The copy goes through the ten-argument constructor, which also adds it to the same
            // fields group. ComboValues is restored below, while ValidRange, font style, tooltip,
            // grid links and Parent start fresh.
            var retPar = new TargetDisplayParameter(m_Index, Key, IsHidden, AppendIndexToDescription, this.PropertyName, PropertyType, IsReadOnly, relatedRect, details, ParentFieldGroup);
            if (ComboValues != null)
                retPar.ComboValues = new List<string>(ComboValues);

            return retPar;
        }


        /// <summary>
        /// Shorthand that deep-copies this row's own element, if it has one.
        /// </summary>
        public TargetDisplayParameter DeepCopy()
        {
            return DeepCopy(null);
        }


        /// <summary>
        /// copies all properties of the template which are of interest/allowed to import--> for property editor here upon instantiation
        /// </summary>
        /// <param name="template"></param>
        /// <returns></returns>
        public TargetDisplayParameter CopyPropertiesFrom(TargetDisplayParameter template)
        {
            // this of course skips properties like Parent and others which should stay untouched
            TargetDisplayParameter retBackupPar = null;

            // case CopyRect(false)...
            try
            { retBackupPar = this.DeepCopy(this.BaseParameter == this ? null : this.RelatedDisplayRect); }
            catch (Exception exc)
            {
                // Failures while taking the backup are ignored; the method then returns null
                // instead of a backup row.
                String msg = exc.Message;
            }

            // ... then CopyPropertiesFrom
            try
            {
                // Fonts and font colors are copied object to object between the two elements,
                // bypassing the Value text path.
                switch (PropertyName)
                {
                    case PropertyNames.Font:
                        ((GenericText)RelatedDisplayRect).FontStyle = 
                            ((GenericText)template.RelatedDisplayRect).FontStyle;
                        break;

                    case PropertyNames.FontColor:
                        ((GenericText)RelatedDisplayRect).FontColor =
                            ((GenericText)template.RelatedDisplayRect).FontColor;
                        break;

                    case PropertyNames.DateStyle:
                        ((DateMsg)RelatedDisplayRect).PreviewMonthIndex = ((DateMsg)template.RelatedDisplayRect).PreviewMonthIndex;
                        ((DateMsg)RelatedDisplayRect).PreviewWeekdayIndex = ((DateMsg)template.RelatedDisplayRect).PreviewWeekdayIndex;
                        // Rewrites the current style number through the setter after copying the
                        // preview indexes, which refreshes the displayed preview text.
                        this.Value = ((DateMsg)RelatedDisplayRect).DateStyle.ToString(); // set to nearest
                        break;

                    default:
                        // All other properties copy the template's display text through the normal
                        // setter, so range checks, side effects and undo logic apply as for a user
                        // edit.
                        this.Value = template.Value;
                        break;
                }
            }
            catch (Exception exc)
            {
                // A failed copy of one property is ignored, and the method continues with the
                // refresh and the child rows.
                String msg = exc.Message;
            }

            // refresh this very parameter (especially for dateTime display rect)
            try
            { this.Value = "{REFRESH}"; }
            catch (Exception exc)
            {
                // Any exception from the refresh is ignored as well.
                String msg = exc.Message;
            }

            // copy sub-parameters recursively
            if (this.Details != null && template.Details != null)
            {
                // Children are matched by position over the template's count, so this row needs at
                // least as many children as the template.
                for (int i = 0; i < template.Details.Count; i++)
                {
                    this.Details[i].CopyPropertiesFrom(template.Details[i]);
                }
            }

            // Returns the pre-copy backup taken at the start, or null when taking it failed.
            return retBackupPar;
        }


        /// <summary>
        /// A row is shown when the caller asks to show hidden rows or when it is not hidden; the
        /// same flag is then applied to every child row. Rows without a grid row are skipped
        /// together with their children.
        /// </summary>
        public void SynchIsShown(bool showIfTheCase)
        {
            if (RelatedGridRow == null)
                return;

            if (showIfTheCase || !IsHidden)
            {
                RelatedGridRow.Visibility = Visibility.Visible;
            }
            else if (IsHidden)
            {
                RelatedGridRow.Visibility = Visibility.Collapsed;
            }

            if (Details != null)
            {
                foreach (var detail in Details)
                {
                    detail.SynchIsShown(showIfTheCase);
                }
            }
        }

        /// <summary>
        /// Flips the path-shortening mode and refreshes, so the image and media getters return the
        /// other form.
        /// </summary>
        public void ToggleIsValueTruncated()
        {
            this.IsValueTruncated = !this.IsValueTruncated;
            this.Value = "{REFRESH}";
        }


        /// <summary>
        /// Tracks whether the detail area was last opened or closed through Expand or Collapse.
        /// </summary>
        protected bool m_IsExpanded = false;
        public bool IsExpanded { get { return m_IsExpanded; } }

        /// <summary>
        /// Decides from the grid row's current detail visibility rather than from m_IsExpanded, so
        /// it follows the actual row state.
        /// </summary>
        public virtual void ToggleExpansion()
        {
            if (RelatedGridRow.DetailsVisibility == Visibility.Collapsed)
                Expand();
            else
                Collapse();
        }

        /// <summary>
        /// Shows the child rows, switches the icon to the collapse image and records the state; it
        /// does nothing when there is no grid row.
        /// </summary>
        public virtual void Expand()
        {
            if (RelatedGridRow == null)
                return;

            RelatedGridRow.DetailsVisibility = Visibility.Visible;
            ToggleImage = "../Images/collapse.png";
            m_IsExpanded = true;
        }

        /// <summary>
        /// Counterpart of Expand: hides the detail area, restores the expand icon and clears the
        /// flag.
        /// </summary>
        public virtual void Collapse()
        {
            if (RelatedGridRow == null)
                return;
            
            RelatedGridRow.DetailsVisibility = Visibility.Collapsed;
            ToggleImage = "../Images/expand.png";
            m_IsExpanded = false;
        }



        /// <summary>
        /// Non-null text is remembered; passing null re-applies the remembered text. If nothing was
        /// ever set, the call does nothing, and any exception from the row is swallowed.
        /// </summary>
        public void SetTooltip(String tooltipText)
        {
            if (tooltipText != null)
                m_ToolTipText = tooltipText;

            if (tooltipText == null && m_ToolTipText == null)
                return;

            try
            {
                if (RelatedGridRow != null)
                    RelatedGridRow.ToolTip = (tooltipText != null) ? tooltipText : m_ToolTipText;
            }
            catch { }
        }

        /// <summary>
        /// Last non-null tooltip text passed to SetTooltip.
        /// </summary>
        private string m_ToolTipText = null;
    }
}
