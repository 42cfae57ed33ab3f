/*
 * Builds the tree of editable rows that the property grid shows for one display screen, and the
 * display rects behind those rows. Init43 or Init70 stores the window, picture and drawing
 * surface, and with prependMainOptions set creates default mode and option objects plus a
 * "TargetDisplayOptions" node that edits them. AddBackGroundRect creates a default user
 * background, user background, splash screen or screen saver rect, adds a node for it to
 * m_TargetDisplayParameters and adds the rect to m_DisplayRects. AddFieldsGroup appends field
 * groups the same way. Every node forwards ValueChanged to m_SomeValueChanged, and nodes appear in
 * the order the calls are made.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media;
using System.Windows.Forms;
using System.Windows;
using TFTDisplayEditor_7_inches.DisplayRects.Image;
using TFTDisplayEditor_7_inches.DisplayRects;
using LordaLia.Drawing.DisplayRects;
using TFTDisplayEditor_7_inches;

namespace TFTDisplayEditor_7_inches
{
    /// <summary>
    /// Interaction logic for ParametersGroup.xaml
    /// </summary>
    public partial class ParametersGroup : System.Windows.Controls.UserControl
    {
        /// <summary>
        /// Prepares the panel for one screen: stores the parent window and picture, draws through a
        /// Graphics made from the picture's image, records the section prefix and clears hidden
        /// lift states. It differs from Init70 in its option rows: it has a display language row
        /// and a gong type row, picks the backlight auto-turn-off editor from the resolution
        /// setting, and offers light levels 60 to 100 in steps of 10.
        /// </summary>
        public void Init43( MainWindow parent, PictureBox picture, bool prependMainOptions, string sectionPrefix )
        {
            m_Parent = parent;
            m_Picture = picture;
            // Graphics.FromImage needs a non-null image and draws on that exact bitmap, so
            // picture.Image must be set before this call; assigning a new image to the picture
            // later leaves m_Graphics drawing on the old one.
            m_Graphics = Graphics.FromImage( picture.Image );
            m_fileSectionPrefix = sectionPrefix;
            // The null check lets this run before the collection exists; clearing it means a
            // repeated Init starts without the hidden lift states of the previous screen.
            if ( m_HiddenLiftStates != null )
            {
                m_HiddenLiftStates.Clear();
            }

            // When false, only the grid binding and width fitting below run, and m_Mode and
            // m_MainOptions keep whatever they held before.
            if ( prependMainOptions )
            {
                m_Mode = new DisplayMode();
                m_Mode.LCDRotation = StandardRotations._0deg;

                m_Mode.ID_Style = LAYOUT_STYLE.Style0;

                // Fresh defaults that the rows below edit; the screen saver activation and
                // duration are set here but not in Init70, and no rows in this method edit them or
                // the volumes.
                m_MainOptions = new DisplayOptions();
                m_MainOptions.WorkingMode = WorkingModes.PROTOCOL_DEMO;
                m_MainOptions.TargetLanguage = TargetLanguages.En;
                m_MainOptions.TargetLanguage2 = TargetLanguages.Off;
                m_MainOptions.ContactType = ContactTypes.NormallyOpened;
                m_MainOptions.Gong.GongType = GongTypes.TYPE0;
                m_MainOptions.Gong.GongVolume = 3;
                m_MainOptions.SynthVolume = 2;
                m_MainOptions.PhasingFloor = 0;
                m_MainOptions.DisplayLight.AutoTurnOff_Seconds = 60;
                m_MainOptions.DisplayLight.Light_Level = 100;
                m_MainOptions.ScreenSaverActivationTime = 0;
                m_MainOptions.ScreenSaverDuration = 5;

                // The capacity of 10 only sizes the list at first; it grows if more rows are
                // added.
                List<TargetDisplayParameter> genralOptsGr = new List<TargetDisplayParameter>( 10 );

                // Every options row passes -1 as its first argument, while the image rows in
                // AddBackGroundRect pass a slot index (0, or i in the background image loop); the
                // trailing strings are the combo choices, eight languages here.
                genralOptsGr.Add( new TargetDisplayParameter( -1/*HidLift*/, "Options.Language",
                                                              false, false,
                                                              TargetDisplayParameter.PropertyNames.TargetLanguage,
                                                              TargetDisplayParameter.PropertyTypes.Combo,
                                                              false,
                                                              m_MainOptions, null, null, "En", "It", "Fr", "De", "Ru", "Es", "Pt", "Cz" ) );

                // The auto-turn-off editor depends on the Resolution setting: on "TFT70P" it is a
                // text row, otherwise a combo with fixed choices.
                if ( Properties.Settings.Default.Resolution == "TFT70P" )
                {
                    // "{ValidRange:}|0|600|1".Split('|') yields four strings, "{ValidRange:}",
                    // "0", "600" and "1", which go in as the trailing parameter array, the same
                    // token pattern the spinner and screen saver rows use.
                    genralOptsGr.Add( new TargetDisplayParameter( -1/*HidLift*/, "Options.AutoTurnOffLcdBacklightMinutes",
                                                                  false, false,
                                                                  TargetDisplayParameter.PropertyNames.AutoTurnOff,
                                                                  TargetDisplayParameter.PropertyTypes.Text,
                                                                  false,
                                                                  m_MainOptions, null, null, "{ValidRange:}|0|600|1".Split( '|' ) ) );
                }
                else
                {
                    // Eight fixed choices, from "0" up to "180"; the default of 60 set above is
                    // one of them.
                    genralOptsGr.Add( new TargetDisplayParameter( -1/*HidLift*/, "Options.AutoTurnOffLcdBacklightMinutes",
                                                                  false, false,
                                                                  TargetDisplayParameter.PropertyNames.AutoTurnOff,
                                                                  TargetDisplayParameter.PropertyTypes.Combo,
                                                                  false,
                                                                  m_MainOptions, null, null, "0|5|10|15|30|60|120|180".Split( '|' ) ) );
                }

                // Spinner with range tokens 60, 100 and 10; the default Light_Level of 100 set
                // above is the top value of this range.
                genralOptsGr.Add( new TargetDisplayParameter( -1/*HidLift*/, "DisplayLight.Level",
                                                              false, false,
                                                              TargetDisplayParameter.PropertyNames.LightLevel,
                                                              TargetDisplayParameter.PropertyTypes.Spinner,
                                                              false,
                                                              m_MainOptions, null, null, "{ValidRange:}|60|100|10".Split('|') ) );

                // 27 working mode labels; Init70 also lists 27, but with different wording and
                // order (for example "Binary" is fourth here and "Binario" third there).
                genralOptsGr.Add( new TargetDisplayParameter( -1/*HidLift*/, "WorkingMode.Mode",
                                                              false, false,
                                                              TargetDisplayParameter.PropertyNames.WorkingMode,
                                                              TargetDisplayParameter.PropertyTypes.Combo,
                                                              false,
                                                              m_MainOptions, null, null, 
                                                              "Demo","1PPF","SC 1PPF","Binary","SC Binary","Inverse Binary","SC Inverse Binary","BCD","SC BCD","GRAY VEGA","SC GRAY VEGA","GRAY 4 Bits","GRAY 5 Bits","RS485 1","VEGA Serial","K Serial","N Serial","CAN W","CAN N","CAN A","7 SEGS","Aut NO","Aut NC","Seriale M","CAN MV","CAN AC","KWBUS"
                                                            ) );

                // Three gong choices; only the type is editable here, although GongVolume was also
                // given a default above.
                genralOptsGr.Add( new TargetDisplayParameter( -1/*HidLift*/, "Gong.Type",
                                                              false, false,
                                                              TargetDisplayParameter.PropertyNames.GongType,
                                                              TargetDisplayParameter.PropertyTypes.Combo,
                                                              false,
                                                              m_MainOptions, null, null, "Type 0", "Type 1", "Type 2" ) );

                // Parent row whose own value is the Used combo ("True"/"False", starting at true)
                // and whose children are the rows built above, all bound to m_MainOptions.
                TargetDisplayParameter optionsNid = new TargetDisplayParameter( -1/*HidLift*/, "TargetDisplayOptions",
                                                                                false, false,
                                                                                TargetDisplayParameter.PropertyNames.Used,
                                                                                TargetDisplayParameter.PropertyTypes.Combo,
                                                                                true,
                                                                                m_MainOptions, genralOptsGr, null, "True", "False" );

                // Every node wires ValueChanged into m_SomeValueChanged, so an edit anywhere in the
                // tree goes through the same handler.
                optionsNid.ValueChanged += par => m_SomeValueChanged( par );

                // Like every node it is appended, so it comes first in the grid only when the list
                // is empty at this point; each call with prependMainOptions set appends one more.
                m_TargetDisplayParameters.Add( optionsNid );
            }

            // The binding is made only once, to the same list object, so later calls keep it and
            // the nodes that AddBackGroundRect and AddFieldsGroup append end up in the list the
            // grid shows.
            if ( gridProperties.ItemsSource == null )
                gridProperties.ItemsSource = m_TargetDisplayParameters;

            // Runs on every Init call, after the binding, whether or not option rows were added.
            FitGridsWidth();
        }
        /// <summary>
        /// Same setup as Init43, but with menu and synth language rows defaulting to En, no display
        /// language or gong rows, the auto-turn-off row always a text row whatever the resolution,
        /// and light levels 5 to 100 in steps of 5.
        /// </summary>
        public void Init70( MainWindow parent, PictureBox picture, bool prependMainOptions, string sectionPrefix )
        {
            m_Parent = parent;
            m_Picture = picture;
            m_Graphics = Graphics.FromImage( picture.Image );
            m_fileSectionPrefix = sectionPrefix;

            if ( m_HiddenLiftStates != null )
            {
                m_HiddenLiftStates.Clear();
            }

            if ( prependMainOptions )
            {
                m_Mode = new DisplayMode();
                m_Mode.LCDRotation = StandardRotations._0deg;

                m_Mode.ID_Style = LAYOUT_STYLE.Style0;

                m_MainOptions = new DisplayOptions();
                m_MainOptions.WorkingMode = WorkingModes.PROTOCOL_DEMO;
                m_MainOptions.TargetLanguage = TargetLanguages.En;
                m_MainOptions.TargetLanguage2 = TargetLanguages.Off;
                m_MainOptions.MenuLanguage = TargetLanguages.En;
                m_MainOptions.SynthLanguage = TargetLanguages.En;
                m_MainOptions.ContactType = ContactTypes.NormallyOpened;
                m_MainOptions.Gong.GongType = GongTypes.TYPE0;
                m_MainOptions.Gong.GongVolume = 3;
                m_MainOptions.SynthVolume = 2;
                m_MainOptions.PhasingFloor = 0;
                m_MainOptions.DisplayLight.AutoTurnOff_Seconds = 60;
                // The default of 60 lies on the spinner's range below: 5, 10, … 60, in steps of 5.
                m_MainOptions.DisplayLight.Light_Level = 60;

                List<TargetDisplayParameter> genralOptsGr = new List<TargetDisplayParameter>( 10 );

                // The Init70 labels of the working mode combo; how a label maps to a WorkingModes
                // value is decided outside this method.
                genralOptsGr.Add( new TargetDisplayParameter( -1/*HidLift*/, "WorkingMode.Mode",
                                                              false, false,
                                                              TargetDisplayParameter.PropertyNames.WorkingMode,
                                                              TargetDisplayParameter.PropertyTypes.Combo,
                                                              false,
                                                              m_MainOptions, null, null, 
                                                              "Demo","1 Polo per piano","Binario","Binario negato","BCD","Gray 5","Gray 4S","RS485","CAN W",
"Serial V","Serial K","Serial O","KWBUS","Serial VS","Can S","Can A","7 Segs","Can AC","Autonomo NO","Autonomo NC","Gray 5S","CAN MV",
"CAN VG","Seriale M","CAN IG","Seriale E","Binario O" ) );

                genralOptsGr.Add( new TargetDisplayParameter( -1/*HidLift*/, "Options.MenuLanguage",
                                                              false, false,
                                                              TargetDisplayParameter.PropertyNames.MenuLanguage,
                                                              TargetDisplayParameter.PropertyTypes.Combo,
                                                              false,
                                                              m_MainOptions, null, null, "En", "It", "Fr", "De", "Ru", "Es", "Pt", "Cz" ) );

                genralOptsGr.Add( new TargetDisplayParameter( -1/*HidLift*/, "Options.SynthLanguage",
                                                              false, false,
                                                              TargetDisplayParameter.PropertyNames.SynthLanguage,
                                                              TargetDisplayParameter.PropertyTypes.Combo,
                                                              false,
                                                              m_MainOptions, null, null, "En", "It", "Fr", "De", "Ru", "Es", "Pt", "Cz" ) );

                // Always a text row with the 0, 600, 1 range tokens, unlike Init43, which chooses
                // by resolution.
                genralOptsGr.Add( new TargetDisplayParameter( -1/*HidLift*/, "Options.AutoTurnOffLcdBacklightMinutes",
                                                              false, false,
                                                              TargetDisplayParameter.PropertyNames.AutoTurnOff,
                                                              TargetDisplayParameter.PropertyTypes.Text,
                                                              false,
                                                              m_MainOptions, null, null, "{ValidRange:}|0|600|1".Split('|') ) );

                genralOptsGr.Add( new TargetDisplayParameter( -1/*HidLift*/, "DisplayLight.Level",
                                                              false, false,
                                                              TargetDisplayParameter.PropertyNames.LightLevel,
                                                              TargetDisplayParameter.PropertyTypes.Spinner,
                                                              false,
                                                              m_MainOptions, null, null, "{ValidRange:}|5|100|5".Split('|') ) );

                // Same parent options node as in Init43, holding this method's five child rows.
                TargetDisplayParameter optionsNid = new TargetDisplayParameter( -1/*HidLift*/, "TargetDisplayOptions",
                                                                                false, false,
                                                                                TargetDisplayParameter.PropertyNames.Used,
                                                                                TargetDisplayParameter.PropertyTypes.Combo,
                                                                                true,
                                                                                m_MainOptions, genralOptsGr, null, "True", "False" );

                optionsNid.ValueChanged += par => m_SomeValueChanged( par );

                m_TargetDisplayParameters.Add( optionsNid );
            }

            if ( gridProperties.ItemsSource == null )
                gridProperties.ItemsSource = m_TargetDisplayParameters;

            FitGridsWidth();
        }

        /// <summary>
        /// Creates one background-like rect and its grid node. How parameters is read depends on
        /// type: DefaultUserBackground passes [0] and [1] to the constructor and reads [2] and [3]
        /// as times only when exactly four are given; UserBackground parses [0] as a bool and [1]
        /// as an int; ScreenSaver parses [0] and [1] as seconds; SplashScreen reads none. A bad
        /// bool or int text makes bool.Parse or int.Parse throw FormatException, and too few
        /// entries throw IndexOutOfRangeException.
        /// </summary>
        public void AddBackGroundRect( DisplayItem type, Rectangle rect, short maxIdx, string image, params string[] parameters )
        {
            // The capacity of 6 is only a starting size; the screen saver branch alone adds five
            // rows.
            List<TargetDisplayParameter> subParams = new List<TargetDisplayParameter>( 6 );

            // The default user background is built entirely in this branch, which returns early
            // and, unlike the splash screen and screen saver, leaves m_SelectedBackGround
            // unchanged.
            if ( type == DisplayItem.DefaultUserBackground )
            {
                m_DefaultUserBkGndImage = new DefaultUserBkGndImage( type,
                    IDX.DefaultUserBackground_Used,
                    false, parameters[0], parameters[1], true );

                // A single image slot: MinIdx and MaxIdx are both 0, and the image goes into slot
                // 0, which the Image row below edits.
                m_DefaultUserBkGndImage.DisplayRect = rect;
                m_DefaultUserBkGndImage.MinIdx = 0;
                m_DefaultUserBkGndImage.MaxIdx = 0;
                m_DefaultUserBkGndImage.set_Image( 0, image );

                subParams.Add( new TargetDisplayParameter(
                   -1/*HidLift*/, "Width", true, false,
                   TargetDisplayParameter.PropertyNames.Width,
                   TargetDisplayParameter.PropertyTypes.Text,
                   true, m_DefaultUserBkGndImage ) );

                subParams.Add( new TargetDisplayParameter(
                   -1/*HidLift*/, "Height", true, false,
                   TargetDisplayParameter.PropertyNames.Height,
                   TargetDisplayParameter.PropertyTypes.Text,
                   true, m_DefaultUserBkGndImage ) );

                // Only an array of exactly four entries sets the times; with three or five the
                // object keeps its constructor values.
                if ( parameters.Length == 4 )
                {
                    m_DefaultUserBkGndImage.ActivationTime = int.Parse( parameters[2] );
                    m_DefaultUserBkGndImage.Duration = int.Parse( parameters[3] );
                }

                // Image row at index 0, edited by double click, matching the single slot set
                // above.
                subParams.Add( new TargetDisplayParameter(
                   0, "Image", false, false,
                   TargetDisplayParameter.PropertyNames.Image,
                   TargetDisplayParameter.PropertyTypes.DoubleClick,
                   false, m_DefaultUserBkGndImage ) );

                bool nodeUsedValue = true;
                TargetDisplayParameter nodeNid = new TargetDisplayParameter(
                   -1/*HidLift*/, "UserDefault", false, false,
                   TargetDisplayParameter.PropertyNames.Used,
                   TargetDisplayParameter.PropertyTypes.Combo,
                   nodeUsedValue,
                   m_DefaultUserBkGndImage, subParams, null, "True", "False" );

                // Same forwarding as every other node, so edits to this background reach the
                // common handler.
                nodeNid.ValueChanged += p1 => m_SomeValueChanged( p1 );

                m_TargetDisplayParameters.Add( nodeNid );

                // The rect joins m_DisplayRects, so it sits alongside the screen's other rects
                // from here on.
                m_DisplayRects.Add( m_DefaultUserBkGndImage );

                return;
            }

            // Used as the key of the node built after the switch; only the UserBackground case
            // sets it.
            string sectionPrefix = "";
            switch ( type )
            {
            // The user background is only created and configured here; its rect, index range,
            // image and rows are set up by the shared code after the switch.
            case DisplayItem.UserBackground:
                m_BackGround = new BackgroundDisplayRect( type,
                    IDX.Background_Used,
                    false, true );

                // The first two parameters are parsed in a fixed order: the floor link flag, then
                // the slide show time; for example "True" and "5" give LinkToFloor true and
                // SlideShowTime 5.
                m_BackGround.LinkToFloor = bool.Parse( parameters[0] );
                m_BackGround.SlideShowTime = int.Parse( parameters[1] );

                sectionPrefix = "UserBackgrounds";
                break;

            // The splash screen builds its own rows, appends itself, becomes the selected
            // background and returns, so none of the code after the switch runs for it.
            case DisplayItem.SplashScreen:
                m_SplashScreen = new SplashScreenImage( type,
                    IDX.SplashScreen_Used,
                    false, true );

                m_SplashScreen.DisplayRect = rect;
                m_SplashScreen.MinIdx = 0;
                m_SplashScreen.MaxIdx = 0;
                m_SplashScreen.set_Image( 0, image );

                subParams.Add( new TargetDisplayParameter(
                   -1/*HidLift*/, "Width", true, false,
                   TargetDisplayParameter.PropertyNames.Width,
                   TargetDisplayParameter.PropertyTypes.Text,
                   true, m_SplashScreen ) );

                subParams.Add( new TargetDisplayParameter(
                   -1/*HidLift*/, "Height", true, false,
                   TargetDisplayParameter.PropertyNames.Height,
                   TargetDisplayParameter.PropertyTypes.Text,
                   true, m_SplashScreen ) );

                subParams.Add( new TargetDisplayParameter(
                   0, "Image", false, false,
                   TargetDisplayParameter.PropertyNames.Image,
                   TargetDisplayParameter.PropertyTypes.DoubleClick,
                   false, m_SplashScreen ) );

                bool nodeSplashUsed = true;
                TargetDisplayParameter nodeSplash = new TargetDisplayParameter(
                   -1/*HidLift*/, "SplashScreen", false, false,
                   TargetDisplayParameter.PropertyNames.Used,
                   TargetDisplayParameter.PropertyTypes.Combo,
                   nodeSplashUsed,
                   m_SplashScreen, subParams, null, "True", "False" );

                nodeSplash.ValueChanged += p1 => m_SomeValueChanged( p1 );

                m_TargetDisplayParameters.Add( nodeSplash );

                m_DisplayRects.Add( m_SplashScreen );

                m_SelectedBackGround = m_SplashScreen;
                return;

            // The screen saver is created with IDX.Unused, and its activation and duration come
            // from the first two parameters before its rect and image are set.
            case DisplayItem.ScreenSaver:
                m_ScreenSaver = new ScreenSaver( type,
                    IDX.Unused,
                    false, true );

                m_ScreenSaver.ActivationTimeSec = int.Parse( parameters[0] );
                m_ScreenSaver.DurationTimeSec = int.Parse( parameters[1] );

                m_ScreenSaver.DisplayRect = rect;
                m_ScreenSaver.MinIdx = 0;
                m_ScreenSaver.MaxIdx = 0;
                m_ScreenSaver.set_Image( 0, image );

                subParams.Add( new TargetDisplayParameter(
                   -1/*HidLift*/, "Width", true, false,
                   TargetDisplayParameter.PropertyNames.Width,
                   TargetDisplayParameter.PropertyTypes.Text,
                   true, m_ScreenSaver ) );

                subParams.Add( new TargetDisplayParameter(
                   -1/*HidLift*/, "Height", true, false,
                   TargetDisplayParameter.PropertyNames.Height,
                   TargetDisplayParameter.PropertyTypes.Text,
                   true, m_ScreenSaver ) );

                // Editable timing rows with range tokens 0 to 10000 for activation and 0 to 100
                // for duration, both in steps of 1.
                subParams.Add( new TargetDisplayParameter(
                   -1/*HidLift*/, "ActivationTimeSec", false, false,
                   TargetDisplayParameter.PropertyNames.ScrSaverActivationTime,
                   TargetDisplayParameter.PropertyTypes.Text,
                   false, m_ScreenSaver, null, null, "{ValidRange:}|0|10000|1".Split('|') ) );

                subParams.Add( new TargetDisplayParameter(
                   -1/*HidLift*/, "DurationTimeSec", false, false,
                   TargetDisplayParameter.PropertyNames.ScrSaverDuration,
                   TargetDisplayParameter.PropertyTypes.Text,
                   false, m_ScreenSaver, null, null, "{ValidRange:}|0|100|1".Split('|') ) );

                subParams.Add( new TargetDisplayParameter(
                   0, "Image", false, false,
                   TargetDisplayParameter.PropertyNames.Image,
                   TargetDisplayParameter.PropertyTypes.DoubleClick,
                   false, m_ScreenSaver ) );

                bool nodeSaverUsed = true;
                TargetDisplayParameter nodeSaver = new TargetDisplayParameter(
                   -1/*HidLift*/, "ScreenSaver", false, false,
                   TargetDisplayParameter.PropertyNames.Used,
                   TargetDisplayParameter.PropertyTypes.Combo,
                   nodeSaverUsed,
                   m_ScreenSaver, subParams, null, "True", "False" );

                nodeSaver.ValueChanged += p1 => m_SomeValueChanged( p1 );

                m_TargetDisplayParameters.Add( nodeSaver );

                m_DisplayRects.Add( m_ScreenSaver );

                // Returns like the splash screen, so the shared tail below serves only the user
                // background and any other type that is passed in.
                m_SelectedBackGround = m_ScreenSaver;
                return;
            }

            // Shared tail: for a type not handled by the switch, this works on the m_BackGround
            // already stored from an earlier call. Used is forced to true, and MaxIdx comes from
            // the caller, so this rect can hold several image slots.
            m_BackGround.Used = true;

            m_BackGround.DisplayRect = rect;
            m_BackGround.MinIdx = 0;
            m_BackGround.MaxIdx = maxIdx;

            // A null image leaves the rect with neither an image nor a color set here.
            if ( image != null )
            {
                // A "COLOR:" value sets a solid color instead of an image: the first seven
                // characters are dropped, the rest is split on commas, and the first three parts
                // become red, green and blue at alpha 255; "COLOR: 10,20,30" gives 10, 20 and 30.
                if ( image.StartsWith( "COLOR:" ) )
                {
                    var splitted = image.Substring( 7 ).Split( ',' );
                    m_BackGround.setColor( System.Drawing.Color.FromArgb( 255, int.Parse( splitted[0] ), int.Parse( splitted[1] ), int.Parse( splitted[2] ) ) );
                }
                else
                {
                    // Any other text is stored as the image in slot 0 only, even when maxIdx
                    // allows more slots.
                    m_BackGround.set_Image( 0, image );
                }
            }

            subParams.Add( new TargetDisplayParameter(
                -1/*HidLift*/, "Width", true, false,
                TargetDisplayParameter.PropertyNames.Width,
                TargetDisplayParameter.PropertyTypes.Text,
                true, m_BackGround ) );

            subParams.Add( new TargetDisplayParameter(
                -1/*HidLift*/, "Height", true, false,
                TargetDisplayParameter.PropertyNames.Height,
                TargetDisplayParameter.PropertyTypes.Text,
                true, m_BackGround ) );

            // The user background rows depend on the Resolution setting: "TFT28P" gets only a
            // color row edited by double click, and every other resolution gets the image list,
            // with a floor link row added first on "TFT43P".
            if ( type == DisplayItem.UserBackground )
            {
                if ( Properties.Settings.Default.Resolution == "TFT28P" )
                {
                    subParams.Add( new TargetDisplayParameter(
                        -1/*HidLift*/, "BackgroundColor", false, false,
                        TargetDisplayParameter.PropertyNames.BackgroundColor,
                        TargetDisplayParameter.PropertyTypes.DoubleClick,
                        false, m_BackGround ) );
                }
                else
                {
                    if ( Properties.Settings.Default.Resolution == "TFT43P" )
                    {
                        // The choices run "False", "True", the reverse of the Used combos' "True",
                        // "False".
                        subParams.Add( new TargetDisplayParameter(
                            -1/*HidLift*/, "UserBackground.LinkToFloor", false, false,
                            TargetDisplayParameter.PropertyNames.LinkToFloor,
                            TargetDisplayParameter.PropertyTypes.Combo,
                            false, m_BackGround, null, null, "False", "True" ) );
                    }

                    // One row is made for each of the Global.MAX_USER_BK_IMAGES slots, whatever
                    // count the user enters, each with its slot index i, an empty label and the
                    // selectablesub flag set.
                    List<TargetDisplayParameter> backImgsParams = new List<TargetDisplayParameter>( Global.MAX_USER_BK_IMAGES );

                    for ( int i = 0; i < Global.MAX_USER_BK_IMAGES; i++ )
                    {
                        backImgsParams.Add( new TargetDisplayParameter(
                            i, "", false, true/*selectablesub*/,
                            TargetDisplayParameter.PropertyNames.Image,
                            TargetDisplayParameter.PropertyTypes.DoubleClick,
                            false, m_BackGround ) );
                    }

                    // A text row for the number of static images, with range tokens 1, 30 and 1,
                    // holding the slot rows as its children and drawn with
                    // Global.GridSpecialRowForeBrush in bold so it stands out from plain rows.
                    subParams.Add( new TargetDisplayParameter(
                        -1, "UserBackground.Images", false, false,
                        TargetDisplayParameter.PropertyNames.NumStaticImages,
                        TargetDisplayParameter.PropertyTypes.Text,
                        true, m_BackGround, backImgsParams,
                        false,
                        null,
                        new ParameterFontStyle( Global.GridSpecialRowForeBrush, FontWeights.Bold ),
                        "{ValidRange:}", "1", "30", "1" ) );
                }
            }
            else
            {
                // Any type other than UserBackground that reaches the tail gets a single Image row
                // for slot 0.
                subParams.Add( new TargetDisplayParameter(
                    0, "Image", false, false,
                    TargetDisplayParameter.PropertyNames.Image,
                    TargetDisplayParameter.PropertyTypes.DoubleClick,
                    false, m_BackGround ) );
            }

            // The node for the shared tail is keyed by sectionPrefix, "UserBackgrounds" for the
            // user background, and starts with Used set to true.
            TargetDisplayParameter node = new TargetDisplayParameter( -1/*HidLift*/, sectionPrefix,
                                                                 false, false,
                                                                 TargetDisplayParameter.PropertyNames.Used,
                                                                 TargetDisplayParameter.PropertyTypes.Combo,
                                                                 true, m_BackGround, subParams, null,
                                                                 "True", "False" );
            node.ValueChanged += p1 => m_SomeValueChanged( p1 );

            m_TargetDisplayParameters.Add( node );

            // The rect is appended and becomes the selected background, replacing any splash
            // screen or screen saver selected by an earlier call.
            m_DisplayRects.Add( m_BackGround );
            m_SelectedBackGround = m_BackGround;
        }

        /// <summary>
        /// Creates a field group with the given number of children and links it back to this
        /// screen. It is wired to m_SomeValueChanged like every other node and appended after the
        /// nodes that already exist.
        /// </summary>
        public TargetDisplayFieldsGroup AddFieldsGroup( int numChildren, string descKey )
        {
            TargetDisplayFieldsGroup newField = new TargetDisplayFieldsGroup( numChildren, descKey );
            // The back-reference is set before the group is added, so the group already points to
            // this screen when it appears in the list.
            newField.ParentScreen = this;
            newField.ValueChanged += par => m_SomeValueChanged( par );
            // It is appended at the end like every other node, and it is returned so the caller
            // can fill in its children.
            m_TargetDisplayParameters.Add( newField );
            return newField;
        }
    }
}
