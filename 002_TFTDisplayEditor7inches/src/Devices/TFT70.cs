/*
 * Fills two ParametersGroup layouts, a main screen and an emergency screen, with background, logo,
 * animated image, text, clock and playlist rectangles. Their boxes, fonts and colors come from
 * Global.DefaultValues. ExportProject then turns the filled groups into an export folder tree and
 * three tar.bz2 archives, reaching both groups through MainWindow fields. Each Init method calls
 * Init70 on its group before adding any rect, and its lift state loop feeds both the status icon
 * fields group and the text list of the state message rect, so their entries share one index. The
 * remaining methods are paired switch tables that turn stored integers or combo box indexes into
 * enums and back, and map unknown input to the entry for 0.
 */
using System.Linq;

using System;
using System.Windows;
using System.Windows.Controls;

using System.Drawing;
using System.Drawing.Imaging;
using System.Drawing.Text;


using System.IO;
using System.Xml.Linq;

using System.Xml.Serialization;
using System.Xml.Schema;


using ICSharpCode.SharpZipLib.Zip;
using ICSharpCode.SharpZipLib.Tar;
using ICSharpCode.SharpZipLib.BZip2;
using ICSharpCode.SharpZipLib.Core;

using LordaLia.Wpf.Controls;
using LordaLia.Drawing.DisplayRects;
using TFTDisplayEditor_7_inches.DisplayRects;
using TFTDisplayEditor_7_inches.DisplayRects.Image;
using TFTDisplayEditor_7_inches.DisplayRects.Text;

namespace TFTDisplayEditor_7_inches.Devices
{
    /// <summary>
    /// Holds no instance state: apart from the Name constant, everything these methods read or
    /// change lives in the groups and MainWindow passed in, or in the static Global class.
    /// </summary>
    public static class TFT70
    {
        /// <summary>
        /// Being const, its value is copied into every assembly that reads it at compile time, so a
        /// change here only reaches callers in other assemblies after they are rebuilt.
        /// </summary>
        public const string Name = "TFT70P";

        //Init Groups
        public static void InitMainScreenGroup(ParametersGroup groupMainScreen, MainWindow mainWnd)
        {
            // Init70 runs before any Add call, so the rects below are added to a group already
            // bound to this window and its preview image; the main screen passes true and an empty
            // string, where InitEmergencyScreenGroup passes false and "Emerg".
            groupMainScreen.Init70(mainWnd, mainWnd.picImage, true, "");

            // The background spans the whole target resolution from the origin, so a resolution of
            // 800 by 480 gives Rectangle(0, 0, 800, 480). Its image path joins the startup
            // background folder and the default file name by plain concatenation, with no
            // separator added. The string pair carries the RGB565 tag and the ID string, in the
            // same order the image rects take them as separate arguments.
            groupMainScreen.AddBackGroundRect(DisplayItem.DefaultUserBackground, new System.Drawing.Rectangle(0, 0, Global.TargetDisplayResolution.Width, Global.TargetDisplayResolution.Height),
                (Int16)0, string.Format("{0}{1}", Global.StartupBkImgPath, Global.DEFAULT_DEFAULT_USER_BK_IMAGE), new string[] { "[RGB565.DefaultUserBkGndImage]", "ID_DefaultUserBkGnd_Image" });

            // The user background slot gets index MAX_USER_BK_IMAGES - 1 narrowed to Int16, so a
            // constant of 5 would pass 4. Unlike the default background it gets no image path, and
            // the two strings are passed on as they stand.
            groupMainScreen.AddBackGroundRect(DisplayItem.UserBackground, new System.Drawing.Rectangle(0, 0, Global.TargetDisplayResolution.Width, Global.TargetDisplayResolution.Height),
                (Int16)(Global.MAX_USER_BK_IMAGES - 1), null, new string[] { "true", "4" });

            // The logo box is copied field by field from the default CE image rect, and its path
            // is the startup logo folder followed by CE.png. The first flag is true here but false
            // for the same logo on the emergency screen. The last three strings are the RGB565
            // tag, the ID string and a plain name.
            groupMainScreen.AddImageRect(DisplayItem.CELogo, new System.Drawing.Rectangle(Global.DefaultValues.Def0DegStyle0Values.CeImageRect.X,
                                                                                                        Global.DefaultValues.Def0DegStyle0Values.CeImageRect.Y,
                                                                                                        Global.DefaultValues.Def0DegStyle0Values.CeImageRect.Width,
                                                                                                        Global.DefaultValues.Def0DegStyle0Values.CeImageRect.Height),
                                                string.Format("{0}{1}", Global.StartupLogosImgPath, "CE.png"), true, true, "[RGB565.CELogo]", "ID_CE_Image", "CELogo");

            // Same argument pattern as the CE logo but with logo.png and the first flag false,
            // which is also what the emergency screen uses; only the tag and ID strings differ
            // between the two screens.
            groupMainScreen.AddImageRect(DisplayItem.CustomerLogo, new System.Drawing.Rectangle(Global.DefaultValues.Def0DegStyle0Values.LogoImageRect.X,
                                                                                                              Global.DefaultValues.Def0DegStyle0Values.LogoImageRect.Y,
                                                                                                              Global.DefaultValues.Def0DegStyle0Values.LogoImageRect.Width,
                                                                                                              Global.DefaultValues.Def0DegStyle0Values.LogoImageRect.Height),
                                                string.Format("{0}{1}", Global.StartupLogosImgPath, "logo.png"), false, true, "[RGB565.CustomerLogo]", "ID_Logo_Image", "CustomerLogo");

            // Indexed by lift state number in the loop below, so it needs at least LiftStatesCount
            // entries, or the loop throws IndexOutOfRangeException at the first missing one.
            string[] frames = Global.DEFAULT_LIFT_STATE_FIRST_FRAMES;

            // Each key goes through Global.Strings twice per state: once for the state rect label
            // and once for the message text list. Both therefore get the same text as long as the
            // lookup returns the same value for the same key.
            string[] friendlyKeys = Global.DEFAULT_LIFT_STATE_FRIENDLY_KEYS;
            // Rewritten in place by the loop below, which turns each bare frame name into a full
            // path before the array is handed to the direction rect.
            string[] liftDirFrames = Global.DEFAULT_LIFT_DIR_FRAMES;

            // Prefixes each direction frame file name with the direction image folder, in the new
            // array that Global.DEFAULT_LIFT_DIR_FRAMES builds on every read.
            for (int i = 0; i < liftDirFrames.Length; i++)
                liftDirFrames[i] = string.Format("{0}{1}", Global.StartupDirImgPath, liftDirFrames[i]);

            // The direction arrow gets index -1, outside the 0-based range the state loop uses,
            // and takes the whole prefixed array as its frame list. Its numbers 8, 3, 3, 3 and 200
            // differ from the 0, 1, 0, 0 and 200 given to each single-frame state rect. The two
            // trailing nulls stand where the state rects pass a localized label and fieldsGroup.
            groupMainScreen.AddAnimatedImageRect(DisplayItem.LiftDir, -1, new System.Drawing.Rectangle(Global.DefaultValues.Def0DegStyle0Values.LiftDirRect.X,
                                                                                                                      Global.DefaultValues.Def0DegStyle0Values.LiftDirRect.Y,
                                                                                                                      Global.DefaultValues.Def0DegStyle0Values.LiftDirRect.Width,
                                                                                                                      Global.DefaultValues.Def0DegStyle0Values.LiftDirRect.Height),
                8, 3, 3, 3, 200,
                liftDirFrames, true, true, "", "", "LiftUpDownArrow", null, null);

            // The fields group is sized to LiftStatesCount and handed to every state rect in the
            // loop. It is collapsed only at the very end of the method, after all of its members
            // exist.
            TargetDisplayFieldsGroup fieldsGroup = groupMainScreen.AddFieldsGroup(Global.LiftStatesCount, "STATUS_ICONS");

            // One flag per lift state, read as intensityAdjustmentArray[i] and passed as the state
            // rect's first boolean. The array has 21 entries, so a LiftStatesCount above 21 throws
            // IndexOutOfRangeException inside the loop, while a smaller count leaves the tail
            // unread. The trailing labels are plain comments, so the code does not tie any entry
            // to a state; only its position counts.
            bool[] intensityAdjustmentArray = new bool[] { true // STANDBY
                                                         , true // REVISION
                                                         , true // OUT_OF_SERVICE
                                                         , true // INACTIVE
                                                         , true // ACTIVE
                                                         , true // MOVING
                                                         , true // UP ARROW
                                                         , false// DOWN ARROW
                                                         , true // FIRE3_READY
                                                         , false// FIRE3_STANDBY
                                                         , true // FIRE3_ACTIVE
                                                         , true // FIRE2_READY
                                                         , false// FIRE2_GRANTED
                                                         , false// FIRE2_ACTIVE
                                                         , true // SABBATH_ACTIVE
                                                         , false// EARTHQUAKE_INACTIVE
                                                         , false// EARTHQUAKE_INACTIVE
                                                         , false// EARTHQUAKE_INACTIVE
                                                         , true // WHEELCHAIR_POSITIONING
                                                         , false// BIDIRECTIONAL_RESCUE_ACTIVE
                                                         , false// INTENSE_TRAFFIC_ACTIVE
                                                         };

            // Collects the localized state names in state order. After the loop it becomes the
            // text list of the state message rect, so message entry i is the text that belongs to
            // state rect i.
            string[] keys = new string[Global.LiftStatesCount];

            // Each pass adds one state rect built from parallel sources that share index i:
            // LiftStateRects, frames, intensityAdjustmentArray and friendlyKeys. With i = 2 the
            // rect takes the box LiftStateRects[2], a one-element frame array holding
            // StartupStateImgPath followed by frames[2], the flag intensityAdjustmentArray[2] and
            // the label Global.Strings(friendlyKeys[2]).
            for (int i = 0; i < Global.LiftStatesCount; i++)
            {
                // The frame array always holds exactly one path, built from the state image
                // folder. Unlike the arrow, each state rect also receives its localized label and
                // the shared fieldsGroup.
                groupMainScreen.AddAnimatedImageRect(DisplayItem.LiftState, i,
                                                     new System.Drawing.Rectangle(Global.DefaultValues.Def0DegStyle0Values.LiftStateRects[i].X,
                                                                                  Global.DefaultValues.Def0DegStyle0Values.LiftStateRects[i].Y,
                                                                                  Global.DefaultValues.Def0DegStyle0Values.LiftStateRects[i].Width,
                                                                                  Global.DefaultValues.Def0DegStyle0Values.LiftStateRects[i].Height),
                                                     0, 1, 0, 0, 200,
                                                     new string[] { string.Format("{0}{1}", Global.StartupStateImgPath, frames[i]) }, intensityAdjustmentArray[i], true, "", "", "LiftState", Global.Strings(friendlyKeys[i]), fieldsGroup);

                // Same lookup as the label just passed to the rect, kept so the message rect below
                // can list every state's text.
                keys[i] = Global.Strings(friendlyKeys[i]);
            }

            // The state message rect takes the localized state names collected above, with the
            // "main" font and color variants. The first of its three booleans is true on both
            // screens. "ID_LiftStateMsg_Text0" and "ID_LiftStateMsg_" are the two ID strings for
            // its texts.
            groupMainScreen.AddTextRect(DisplayItem.LiftStateMessage, new System.Drawing.Rectangle(Global.DefaultValues.Def0DegStyle0Values.LiftStateMsgRect.X,
                                                                                                               Global.DefaultValues.Def0DegStyle0Values.LiftStateMsgRect.Y,
                                                                                                               Global.DefaultValues.Def0DegStyle0Values.LiftStateMsgRect.Width,
                                                                                                               Global.DefaultValues.Def0DegStyle0Values.LiftStateMsgRect.Height),
                                                                   Global.DefaultValues.DefaultLiftStateMessageFont("main"),
                                                                   Global.DefaultValues.DefaultLiftStateMessageFontColor("main"),
                                                                   Global.DefaultValues.DefaultLiftStateMessageTextAlignment,
                                                                   keys, true, true, false, "[RGB565.LiftStateMsg]", "ID_LiftStateMsg_Text0", "ID_LiftStateMsg_", "LiftStateMsg");

            // The date rect is given null instead of a text list, while every other text rect here
            // receives an array. It shares the "PreviewText" ID string with the single-text rects
            // below.
            groupMainScreen.AddTextRect(DisplayItem.DateMessage, new System.Drawing.Rectangle(Global.DefaultValues.Def0DegStyle0Values.DateMsgRect.X,
                                                                                               Global.DefaultValues.Def0DegStyle0Values.DateMsgRect.Y,
                                                                                               Global.DefaultValues.Def0DegStyle0Values.DateMsgRect.Width,
                                                                                               Global.DefaultValues.Def0DegStyle0Values.DateMsgRect.Height),
                                                                Global.DefaultValues.DefaultDateFont,
                                                                Global.DefaultValues.DefaultDateFontColor("main"),
                                                                Global.DefaultValues.DefaultDateTextAlignment,
                                                                null, false, true, false, "[RGB565.DateMsg]", "PreviewText", "ID_DateMsg_", "DateText");

            // Weekday names are localized the same way as the state names. The keys variable is
            // pointed at a new array sized to the weekday key count, so the state message rect
            // keeps the earlier array untouched.
            string[] friendlyWeekdayKeys = Global.DEFAULT_WEEKDAYS_KEYS;
            keys = new string[friendlyWeekdayKeys.Length];

            for (int i = 0; i < friendlyWeekdayKeys.Length; i++)
            {
                keys[i] = Global.Strings(friendlyWeekdayKeys[i]);
            }

            // The weekday rect takes the whole localized list, with "ID_WeekDayMsg_Text0" as its
            // first ID string, following the same pattern as the state message rect.
            groupMainScreen.AddTextRect(DisplayItem.WeekMessage, new System.Drawing.Rectangle(Global.DefaultValues.Def0DegStyle0Values.WeekdayMsgRect.X,
                                                                                                           Global.DefaultValues.Def0DegStyle0Values.WeekdayMsgRect.Y,
                                                                                                           Global.DefaultValues.Def0DegStyle0Values.WeekdayMsgRect.Width,
                                                                                                           Global.DefaultValues.Def0DegStyle0Values.WeekdayMsgRect.Height),
                                                                Global.DefaultValues.DefaultWeekFont,
                                                                Global.DefaultValues.DefaultWeekFontColor("main"),
                                                                Global.DefaultValues.DefaultWeekTextAlignment,
                                                                keys, false, true, false, "[RGB565.WeekDayMsg]", "ID_WeekDayMsg_Text0", "ID_WeekDayMsg_", "WeekDayMsg");

            // The time text is a snapshot of the local clock when this method runs, formatted as
            // HH:mm with the current culture's time separator: at 14:05 it starts as "14:05" and
            // at 9:07 in the morning as "09:07". Nothing in this method refreshes it later.
            groupMainScreen.AddTextRect(DisplayItem.TimeMessage, new System.Drawing.Rectangle(Global.DefaultValues.Def0DegStyle0Values.TimeMsgRect.X,
                                                                                              Global.DefaultValues.Def0DegStyle0Values.TimeMsgRect.Y,
                                                                                              Global.DefaultValues.Def0DegStyle0Values.TimeMsgRect.Width,
                                                                                              Global.DefaultValues.Def0DegStyle0Values.TimeMsgRect.Height),
                                                                Global.DefaultValues.DefaultTimeFont,
                                                                Global.DefaultValues.DefaultTimeFontColor("main"),
                                                                Global.DefaultValues.DefaultTimeTextAlignment,
                                                                new string[] { String.Format("{0:HH:mm}", DateTime.Now) }, false, true, true, "[RGB565.TimeMsg]", "PreviewText", "ID_TimeMsg_", "TimeText");

            // Floor, floor description, serial, capacity, persons, CE, build year and brand rects
            // each get one default text from Global.DefaultValues. On this screen the floor rect's
            // first boolean is true, while the emergency screen sets the first boolean false for
            // every one of these rects.
            groupMainScreen.AddTextRect(DisplayItem.FloorMessage, new System.Drawing.Rectangle(Global.DefaultValues.Def0DegStyle0Values.FloorMsgRect.X,
                                                                                                    Global.DefaultValues.Def0DegStyle0Values.FloorMsgRect.Y,
                                                                                                    Global.DefaultValues.Def0DegStyle0Values.FloorMsgRect.Width,
                                                                                                    Global.DefaultValues.Def0DegStyle0Values.FloorMsgRect.Height),
                                                                Global.DefaultValues.DefaultFloorFont,
                                                                Global.DefaultValues.DefaultFloorFontColor("main"),
                                                                Global.DefaultValues.DefaultFloorTextAlignment,
                                                                new string[] { Global.DefaultValues.DefaultFloorText }, true, true, true, "[RGB565.FloorMsg]", "PreviewText", "ID_FloorMsg_", "FloorText");

            // The description color comes from a property rather than a call with "main" or
            // "emerg", so both screens start with the same description color.
            groupMainScreen.AddTextRect(DisplayItem.FloorDecriptionMessage, new System.Drawing.Rectangle(Global.DefaultValues.Def0DegStyle0Values.FloorDescMsgRect.X,
                                                                                                               Global.DefaultValues.Def0DegStyle0Values.FloorDescMsgRect.Y,
                                                                                                               Global.DefaultValues.Def0DegStyle0Values.FloorDescMsgRect.Width,
                                                                                                               Global.DefaultValues.Def0DegStyle0Values.FloorDescMsgRect.Height),
                                                                    Global.DefaultValues.DefaultFloorDescriptionFont,
                                                                    Global.DefaultValues.DefaultFloorDescriptionFontColor,
                                                                    Global.DefaultValues.DefaultFloorDescriptionTextAlignment,
                                                                    new string[] { Global.DefaultValues.DefaultFloorDescriptionText }, true, true, true, "[RGB565.FloorDesc]", "PreviewText", "ID_FloorDescMsg_", "FloorDescription");

            // The serial number rect ends its booleans with false, like the state message, date
            // and weekday rects. The time, floor, description, capacity, persons, CE, build year
            // and brand rects end with true.
            groupMainScreen.AddTextRect(DisplayItem.SerialNumber, new System.Drawing.Rectangle(Global.DefaultValues.Def0DegStyle0Values.SerialNumberRect.X,
                                                                                                       Global.DefaultValues.Def0DegStyle0Values.SerialNumberRect.Y,
                                                                                                       Global.DefaultValues.Def0DegStyle0Values.SerialNumberRect.Width,
                                                                                                       Global.DefaultValues.Def0DegStyle0Values.SerialNumberRect.Height),
                                                                    Global.DefaultValues.DefaultSerialNumFont,
                                                                    Global.DefaultValues.DefaultSerialNumFontColor("main"),
                                                                    Global.DefaultValues.DefaultSerialNumTextAlignment,
                                                                    new string[] { Global.DefaultValues.DefaultSerialNumText }, true, true, false, "[RGB565.SerialNumberMsg]", "PreviewText", "ID_SerialNumberMsg_", "SerialNumber");

            // Capacity starts with its first boolean true, while persons, build year and brand
            // below start with false. Otherwise all four follow the same argument pattern with
            // their own default box, font, color and text.
            groupMainScreen.AddTextRect(DisplayItem.Capacity, new System.Drawing.Rectangle(Global.DefaultValues.Def0DegStyle0Values.CapacityMsgRect.X,
                                                                                                  Global.DefaultValues.Def0DegStyle0Values.CapacityMsgRect.Y,
                                                                                                  Global.DefaultValues.Def0DegStyle0Values.CapacityMsgRect.Width,
                                                                                                  Global.DefaultValues.Def0DegStyle0Values.CapacityMsgRect.Height),
                                                                  Global.DefaultValues.DefaultCapacityFont,
                                                                  Global.DefaultValues.DefaultCapacityFontColor("main"),
                                                                  Global.DefaultValues.DefaultCapacityTextAlignment,
                                                                  new string[] { Global.DefaultValues.DefaultCapacityText }, true, true, true, "[RGB565.CapacityMsg]", "PreviewText", "ID_CapacityMsg_", "Capacity");

            groupMainScreen.AddTextRect(DisplayItem.Persons, new System.Drawing.Rectangle(Global.DefaultValues.Def0DegStyle0Values.PersonsMsgRect.X,
                                                                                                       Global.DefaultValues.Def0DegStyle0Values.PersonsMsgRect.Y,
                                                                                                       Global.DefaultValues.Def0DegStyle0Values.PersonsMsgRect.Width,
                                                                                                       Global.DefaultValues.Def0DegStyle0Values.PersonsMsgRect.Height),
                                                                    Global.DefaultValues.DefaultPersonsFont,
                                                                    Global.DefaultValues.DefaultPersonsFontColor("main"),
                                                                    Global.DefaultValues.DefaultPersonsTextAlignment,
                                                                    new string[] { Global.DefaultValues.DefaultPersonsText }, false, true, true, "[RGB565.PersonsMsg]", "PreviewText", "ID_PersonsMsg_", "Persons");

            // The CE text rect is separate from the CE logo image added above: it uses CeTextRect,
            // while the logo uses CeImageRect.
            groupMainScreen.AddTextRect(DisplayItem.CeMessage, new System.Drawing.Rectangle(Global.DefaultValues.Def0DegStyle0Values.CeTextRect.X,
                                                                                            Global.DefaultValues.Def0DegStyle0Values.CeTextRect.Y,
                                                                                            Global.DefaultValues.Def0DegStyle0Values.CeTextRect.Width,
                                                                                            Global.DefaultValues.Def0DegStyle0Values.CeTextRect.Height),
                                                            Global.DefaultValues.DefaultCeMessageFont,
                                                            Global.DefaultValues.DefaultCeMessageFontColor("main"),
                                                            Global.DefaultValues.DefaultCeMessageTextAlignment,
                                                            new string[] { Global.DefaultValues.DefaultCeMessageText }, true, true, true, "[RGB565.CeMsg]", "PreviewText", "ID_CeMsg_", "CEText");

            // Build year and brand both start with their first boolean false on this screen,
            // unlike the floor, description, serial, capacity and CE rects.
            groupMainScreen.AddTextRect(DisplayItem.BuildYear, new System.Drawing.Rectangle(Global.DefaultValues.Def0DegStyle0Values.BuildYearMsgRect.X,
                                                                                                   Global.DefaultValues.Def0DegStyle0Values.BuildYearMsgRect.Y,
                                                                                                   Global.DefaultValues.Def0DegStyle0Values.BuildYearMsgRect.Width,
                                                                                                   Global.DefaultValues.Def0DegStyle0Values.BuildYearMsgRect.Height),
                                                                    Global.DefaultValues.DefaultBuildYearMessageFont,
                                                                    Global.DefaultValues.DefaultBuildYearMessageFontColor("main"),
                                                                    Global.DefaultValues.DefaultBuildYearMessageTextAlignment,
                                                                    new string[] { Global.DefaultValues.DefaultBuildYearMessageText }, false, true, true, "[RGB565.BuildYearMsg]", "PreviewText", "ID_BuildYearMsg_", "BuildYearText");

            groupMainScreen.AddTextRect(DisplayItem.Brand, new System.Drawing.Rectangle(Global.DefaultValues.Def0DegStyle0Values.BrandMsgRect.X,
                                                                                               Global.DefaultValues.Def0DegStyle0Values.BrandMsgRect.Y,
                                                                                               Global.DefaultValues.Def0DegStyle0Values.BrandMsgRect.Width,
                                                                                               Global.DefaultValues.Def0DegStyle0Values.BrandMsgRect.Height),
                                                                    Global.DefaultValues.DefaultBrandMessageFont,
                                                                    Global.DefaultValues.DefaultBrandMessageFontColor("main"),
                                                                    Global.DefaultValues.DefaultBrandMessageTextAlignment,
                                                                    new string[] { Global.DefaultValues.DefaultBrandMessageText }, false, true, true, "[RGB565.BrandMsg]", "PreviewText", "ID_BrandMsg_", "BrandText");

            // The clock sits at the origin with a fixed 200 by 200 box rather than a default from
            // Global.DefaultValues, and gets the color name "Black" and the Big format. The
            // emergency screen adds an identical clock.
            groupMainScreen.AddAnalogueClockRect(
                new System.Drawing.Rectangle(0, 0, 200, 200),
                false,
                true,
                "AnalogueClock",
                "Black",
                AnalogueClock.Formats.Big
            );

            // Only the main screen gets a playlist rect, fixed at 320 by 240 from the origin with
            // the Small format. ExportProject matches this by calling ExportPlayList for the main
            // group alone.
            groupMainScreen.AddPlayListRect(
                new System.Drawing.Rectangle(0, 0, 320, 240),
                true,
                true,
                "PlayList",
                PlayListDisplayRect.Formats.Small
            );

            // Collapsing runs last, once every state rect has been added to the group.
            fieldsGroup.Collapse();
        }

        /// <summary>
        /// Mirrors InitMainScreenGroup for the emergency layout, adding the same rect kinds in the
        /// same order except the playlist. It uses "emerg" fonts and colors, Emerg tag and ID
        /// strings, and EmergLiftStateRects and EmergLiftStateMsgRect for the state icons and
        /// message. Most first booleans are false. It then preselects one state message and
        /// recomputes position indexes, two steps the main screen does not take.
        /// </summary>
        public static void InitEmergencyScreenGroup(ParametersGroup groupEmergencyScreen, MainWindow mainWnd)
        {
            // Same Init70 call as the main screen, but with false and "Emerg"; it again comes
            // before every Add call.
            groupEmergencyScreen.Init70(mainWnd, mainWnd.picImage, false, "Emerg");

            // The emergency background is always white.png from the startup background folder
            // instead of the configurable default image. Its index is a plain 0 without the Int16
            // cast the main screen uses; a constant 0 converts implicitly.
            groupEmergencyScreen.AddBackGroundRect(DisplayItem.DefaultUserBackground, new System.Drawing.Rectangle(0, 0, Global.TargetDisplayResolution.Width, Global.TargetDisplayResolution.Height),
                0, string.Format("{0}{1}", Global.StartupBkImgPath, "white.png"), new string[] { "[RGB565.EmergencyBkGndImage]", "ID_EmergencyBkGnd_Image" });

            // Same box and file as the main CE logo, but with the first flag false and Emerg tag
            // and ID strings.
            groupEmergencyScreen.AddImageRect(DisplayItem.CELogo, new System.Drawing.Rectangle(Global.DefaultValues.Def0DegStyle0Values.CeImageRect.X,
                                                                                                              Global.DefaultValues.Def0DegStyle0Values.CeImageRect.Y,
                                                                                                              Global.DefaultValues.Def0DegStyle0Values.CeImageRect.Width,
                                                                                                              Global.DefaultValues.Def0DegStyle0Values.CeImageRect.Height),
                                                    string.Format("{0}{1}", Global.StartupLogosImgPath, "CE.png"), false, true, "[RGB565.EmergCELogo]", "ID_EmergCE_Image", "CELogo");

            // Same flags as the main customer logo; only the tag and ID strings carry the Emerg
            // marker.
            groupEmergencyScreen.AddImageRect(DisplayItem.CustomerLogo, new System.Drawing.Rectangle(Global.DefaultValues.Def0DegStyle0Values.LogoImageRect.X,
                                                                                                                      Global.DefaultValues.Def0DegStyle0Values.LogoImageRect.Y,
                                                                                                                      Global.DefaultValues.Def0DegStyle0Values.LogoImageRect.Width,
                                                                                                                      Global.DefaultValues.Def0DegStyle0Values.LogoImageRect.Height),
                                                    string.Format("{0}{1}", Global.StartupLogosImgPath, "logo.png"), false, true, "[RGB565.EmergCustomerLogo]", "ID_EmergLogo_Image", "CustomerLogo");

            // The same default arrays as the main screen, each obtained again here; the direction
            // frame array is prefixed in place below just as before.
            string[] frames = Global.DEFAULT_LIFT_STATE_FIRST_FRAMES;

            string[] friendlyKeys = Global.DEFAULT_LIFT_STATE_FRIENDLY_KEYS;
            string[] liftDirFrames = Global.DEFAULT_LIFT_DIR_FRAMES;

            // Prefixes each direction frame with the direction image folder, in the new array that
            // Global.DEFAULT_LIFT_DIR_FRAMES builds on every read.
            for (int i = 0; i < liftDirFrames.Length; i++)
                liftDirFrames[i] = string.Format("{0}{1}", Global.StartupDirImgPath, liftDirFrames[i]);

            // Same frames and numbers as the main screen's arrow, but the first flag is false.
            groupEmergencyScreen.AddAnimatedImageRect(DisplayItem.LiftDir, -1, new System.Drawing.Rectangle(Global.DefaultValues.Def0DegStyle0Values.LiftDirRect.X,
                                                                                                                            Global.DefaultValues.Def0DegStyle0Values.LiftDirRect.Y,
                                                                                                                            Global.DefaultValues.Def0DegStyle0Values.LiftDirRect.Width,
                                                                                                                            Global.DefaultValues.Def0DegStyle0Values.LiftDirRect.Height),
                8, 3, 3, 3, 200,
                liftDirFrames, false, true, "", "", "LiftUpDownArrow", null, null);

            // A separate fields group for this screen, sized and collapsed the same way as the
            // main one.
            TargetDisplayFieldsGroup fieldsGroup = groupEmergencyScreen.AddFieldsGroup(Global.LiftStatesCount, "STATUS_ICONS");

            // Emergency flags, again one per state in index order. Only three entries are true,
            // and the same 21-entry limit on LiftStatesCount applies.
            bool[] intensityAdjustmentArray = new bool[] { false // STANDBY
                                                         , false // REVISION
                                                         , true  // OUT_OF_SERVICE
                                                         , true // INACTIVE
                                                         , false // ACTIVE
                                                         , false // MOVING
                                                         , false // UP ARROW
                                                         , true  // DOWN ARROW
                                                         , false // FIRE3_READY
                                                         , false // FIRE3_STANDBY
                                                         , false // FIRE3_ACTIVE
                                                         , false // FIRE2_READY
                                                         , false // FIRE2_GRANTED
                                                         , false // FIRE2_ACTIVE
                                                         , false // SABBATH_ACTIVE
                                                         , false // EARTHQUAKE_INACTIVE
                                                         , false // EARTHQUAKE_INACTIVE
                                                         , false // EARTHQUAKE_INACTIVE
                                                         , false // WHEELCHAIR_POSITIONING
                                                         , false // BIDIRECTIONAL_RESCUE_ACTIVE
                                                         , false // INTENSE_TRAFFIC_ACTIVE
                                                         };

            string[] keys = new string[Global.LiftStatesCount];

            // Same loop as the main screen, except that the boxes come from EmergLiftStateRects,
            // which must also hold at least LiftStatesCount entries.
            for (int i = 0; i < Global.LiftStatesCount; i++)
            {
                groupEmergencyScreen.AddAnimatedImageRect(DisplayItem.LiftState, i,
                                                     new System.Drawing.Rectangle(Global.DefaultValues.Def0DegStyle0Values.EmergLiftStateRects[i].X,
                                                                                  Global.DefaultValues.Def0DegStyle0Values.EmergLiftStateRects[i].Y,
                                                                                  Global.DefaultValues.Def0DegStyle0Values.EmergLiftStateRects[i].Width,
                                                                                  Global.DefaultValues.Def0DegStyle0Values.EmergLiftStateRects[i].Height),
                                                     0, 1, 0, 0, 200,
                                                     new string[] { string.Format("{0}{1}", Global.StartupStateImgPath, frames[i]) }, intensityAdjustmentArray[i], true, "", "", "LiftState", Global.Strings(friendlyKeys[i]), fieldsGroup);

                keys[i] = Global.Strings(friendlyKeys[i]);
            }

            // Uses the emergency message box and the "emerg" font and color in place of the main
            // ones. It receives the same localized state list built in the loop above.
            groupEmergencyScreen.AddTextRect(DisplayItem.LiftStateMessage, new System.Drawing.Rectangle(Global.DefaultValues.Def0DegStyle0Values.EmergLiftStateMsgRect.X,
                                                                                                                    Global.DefaultValues.Def0DegStyle0Values.EmergLiftStateMsgRect.Y,
                                                                                                                    Global.DefaultValues.Def0DegStyle0Values.EmergLiftStateMsgRect.Width,
                                                                                                                    Global.DefaultValues.Def0DegStyle0Values.EmergLiftStateMsgRect.Height),
                                                                   Global.DefaultValues.DefaultLiftStateMessageFont("emerg"),
                                                                   Global.DefaultValues.DefaultLiftStateMessageFontColor("emerg"),
                                                                   Global.DefaultValues.DefaultLiftStateMessageTextAlignment,
                                                                   keys, true, true, false, "[RGB565.EmergLiftStateMsg]", "ID_EmergLiftStateMsg_Text0", "ID_LiftStateMsg_", "LiftStateMsg");

            // From here on, each text rect reuses the main screen's default box and font, switches
            // the color argument to "emerg", and uses Emerg tag and ID strings.
            groupEmergencyScreen.AddTextRect(DisplayItem.DateMessage, new System.Drawing.Rectangle(Global.DefaultValues.Def0DegStyle0Values.DateMsgRect.X,
                                                                                                               Global.DefaultValues.Def0DegStyle0Values.DateMsgRect.Y,
                                                                                                               Global.DefaultValues.Def0DegStyle0Values.DateMsgRect.Width,
                                                                                                               Global.DefaultValues.Def0DegStyle0Values.DateMsgRect.Height),
                                                                Global.DefaultValues.DefaultDateFont,
                                                                Global.DefaultValues.DefaultDateFontColor("emerg"),
                                                                Global.DefaultValues.DefaultDateTextAlignment,
                                                                null, false, true, false, "[RGB565.EmergDateMsg]", "PreviewText", "ID_EmergDateMsg_", "DateText");

            // Localizes the weekday names again for this screen, into a fresh array as on the main
            // screen.
            string[] friendlyWeekdayKeys = Global.DEFAULT_WEEKDAYS_KEYS;
            keys = new string[friendlyWeekdayKeys.Length];

            for (int i = 0; i < friendlyWeekdayKeys.Length; i++)
                keys[i] = Global.Strings(friendlyWeekdayKeys[i]);

            groupEmergencyScreen.AddTextRect(DisplayItem.WeekMessage, new System.Drawing.Rectangle(Global.DefaultValues.Def0DegStyle0Values.WeekdayMsgRect.X,
                                                                                                                   Global.DefaultValues.Def0DegStyle0Values.WeekdayMsgRect.Y,
                                                                                                                   Global.DefaultValues.Def0DegStyle0Values.WeekdayMsgRect.Width,
                                                                                                                   Global.DefaultValues.Def0DegStyle0Values.WeekdayMsgRect.Height),
                                                                Global.DefaultValues.DefaultWeekFont,
                                                                Global.DefaultValues.DefaultWeekFontColor("emerg"),
                                                                Global.DefaultValues.DefaultWeekTextAlignment,
                                                                keys, false, true, false, "[RGB565.EmergWeekDayMsg]", "ID_EmergWeekDayMsg_Text0", "ID_EmergWeekDayMsg_", "WeekDayMsg");

            groupEmergencyScreen.AddTextRect(DisplayItem.TimeMessage, new System.Drawing.Rectangle(Global.DefaultValues.Def0DegStyle0Values.TimeMsgRect.X,
                                                                                                               Global.DefaultValues.Def0DegStyle0Values.TimeMsgRect.Y,
                                                                                                               Global.DefaultValues.Def0DegStyle0Values.TimeMsgRect.Width,
                                                                                                               Global.DefaultValues.Def0DegStyle0Values.TimeMsgRect.Height),
                                                                Global.DefaultValues.DefaultTimeFont,
                                                                Global.DefaultValues.DefaultTimeFontColor("emerg"),
                                                                Global.DefaultValues.DefaultTimeTextAlignment,
                                                                new string[] { String.Format("{0:HH:mm}", DateTime.Now) }, false, true, true, "[RGB565.EmergTimeMsg]", "PreviewText", "ID_EmergTimeMsg_", "TimeText");

            // The floor rect's first boolean is false here, where the main screen passes true.
            groupEmergencyScreen.AddTextRect(DisplayItem.FloorMessage, new System.Drawing.Rectangle(Global.DefaultValues.Def0DegStyle0Values.FloorMsgRect.X,
                                                                                                                    Global.DefaultValues.Def0DegStyle0Values.FloorMsgRect.Y,
                                                                                                                    Global.DefaultValues.Def0DegStyle0Values.FloorMsgRect.Width,
                                                                                                                    Global.DefaultValues.Def0DegStyle0Values.FloorMsgRect.Height),
                                                                Global.DefaultValues.DefaultFloorFont,
                                                                Global.DefaultValues.DefaultFloorFontColor("emerg"),
                                                                Global.DefaultValues.DefaultFloorTextAlignment,
                                                                new string[] { Global.DefaultValues.DefaultFloorText }, false, true, true, "[RGB565.EmergFloorMsg]", "PreviewText", "ID_EmergFloorMsg_", "FloorText");

            groupEmergencyScreen.AddTextRect(DisplayItem.FloorDecriptionMessage, new System.Drawing.Rectangle(Global.DefaultValues.Def0DegStyle0Values.FloorDescMsgRect.X,
                                                                                                                               Global.DefaultValues.Def0DegStyle0Values.FloorDescMsgRect.Y,
                                                                                                                               Global.DefaultValues.Def0DegStyle0Values.FloorDescMsgRect.Width,
                                                                                                                               Global.DefaultValues.Def0DegStyle0Values.FloorDescMsgRect.Height),
                                                                    Global.DefaultValues.DefaultFloorDescriptionFont,
                                                                    Global.DefaultValues.DefaultFloorDescriptionFontColor,
                                                                    Global.DefaultValues.DefaultFloorDescriptionTextAlignment,
                                                                    new string[] { Global.DefaultValues.DefaultFloorDescriptionText }, false, true, true, "[RGB565.EmergFloorDesc]", "PreviewText", "ID_EmergFloorDescMsg_", "FloorDescription");

            groupEmergencyScreen.AddTextRect(DisplayItem.SerialNumber, new System.Drawing.Rectangle(Global.DefaultValues.Def0DegStyle0Values.SerialNumberRect.X,
                                                                                                                       Global.DefaultValues.Def0DegStyle0Values.SerialNumberRect.Y,
                                                                                                                       Global.DefaultValues.Def0DegStyle0Values.SerialNumberRect.Width,
                                                                                                                       Global.DefaultValues.Def0DegStyle0Values.SerialNumberRect.Height),
                                                                    Global.DefaultValues.DefaultSerialNumFont,
                                                                    Global.DefaultValues.DefaultSerialNumFontColor("emerg"),
                                                                    Global.DefaultValues.DefaultSerialNumTextAlignment,
                                                                    new string[] { Global.DefaultValues.DefaultSerialNumText }, false, true, false, "[RGB565.EmergSerialNumberMsg]", "PreviewText", "ID_EmergSerialNumberMsg_", "SerialNumber");

            groupEmergencyScreen.AddTextRect(DisplayItem.Capacity, new System.Drawing.Rectangle(Global.DefaultValues.Def0DegStyle0Values.CapacityMsgRect.X,
                                                                                                                  Global.DefaultValues.Def0DegStyle0Values.CapacityMsgRect.Y,
                                                                                                                  Global.DefaultValues.Def0DegStyle0Values.CapacityMsgRect.Width,
                                                                                                                  Global.DefaultValues.Def0DegStyle0Values.CapacityMsgRect.Height),
                                                                  Global.DefaultValues.DefaultCapacityFont,
                                                                  Global.DefaultValues.DefaultCapacityFontColor("emerg"),
                                                                  Global.DefaultValues.DefaultCapacityTextAlignment,
                                                                  new string[] { Global.DefaultValues.DefaultCapacityText }, false, true, true, "[RGB565.EmergCapacityMsg]", "PreviewText", "ID_EmergCapacityMsg_", "Capacity");

            groupEmergencyScreen.AddTextRect(DisplayItem.Persons, new System.Drawing.Rectangle(Global.DefaultValues.Def0DegStyle0Values.PersonsMsgRect.X,
                                                                                                                       Global.DefaultValues.Def0DegStyle0Values.PersonsMsgRect.Y,
                                                                                                                       Global.DefaultValues.Def0DegStyle0Values.PersonsMsgRect.Width,
                                                                                                                       Global.DefaultValues.Def0DegStyle0Values.PersonsMsgRect.Height),
                                                                    Global.DefaultValues.DefaultPersonsFont,
                                                                    Global.DefaultValues.DefaultPersonsFontColor("emerg"),
                                                                    Global.DefaultValues.DefaultPersonsTextAlignment,
                                                                    new string[] { Global.DefaultValues.DefaultPersonsText }, false, true, true, "[RGB565.EmergPersonsMsg]", "PreviewText", "ID_EmergPersonsMsg_", "Persons");

            groupEmergencyScreen.AddTextRect(DisplayItem.CeMessage, new System.Drawing.Rectangle(Global.DefaultValues.Def0DegStyle0Values.CeTextRect.X,
                                                                                                            Global.DefaultValues.Def0DegStyle0Values.CeTextRect.Y,
                                                                                                            Global.DefaultValues.Def0DegStyle0Values.CeTextRect.Width,
                                                                                                            Global.DefaultValues.Def0DegStyle0Values.CeTextRect.Height),
                                                            Global.DefaultValues.DefaultCeMessageFont,
                                                            Global.DefaultValues.DefaultCeMessageFontColor("emerg"),
                                                            Global.DefaultValues.DefaultCeMessageTextAlignment,
                                                            new string[] { Global.DefaultValues.DefaultCeMessageText }, false, true, true, "[RGB565.EmergCeMsg]", "PreviewText", "ID_EmergCeMsg_", "CEText");

            groupEmergencyScreen.AddTextRect(DisplayItem.BuildYear, new System.Drawing.Rectangle(Global.DefaultValues.Def0DegStyle0Values.BuildYearMsgRect.X,
                                                                                                                   Global.DefaultValues.Def0DegStyle0Values.BuildYearMsgRect.Y,
                                                                                                                   Global.DefaultValues.Def0DegStyle0Values.BuildYearMsgRect.Width,
                                                                                                                   Global.DefaultValues.Def0DegStyle0Values.BuildYearMsgRect.Height),
                                                                    Global.DefaultValues.DefaultBuildYearMessageFont,
                                                                    Global.DefaultValues.DefaultBuildYearMessageFontColor("emerg"),
                                                                    Global.DefaultValues.DefaultBuildYearMessageTextAlignment,
                                                                    new string[] { Global.DefaultValues.DefaultBuildYearMessageText }, false, true, true, "[RGB565.EmergBuildYearMsg]", "PreviewText", "ID_EmergBuildYearMsg_", "BuildYearText");

            groupEmergencyScreen.AddTextRect(DisplayItem.Brand, new System.Drawing.Rectangle(Global.DefaultValues.Def0DegStyle0Values.BrandMsgRect.X,
                                                                                                                Global.DefaultValues.Def0DegStyle0Values.BrandMsgRect.Y,
                                                                                                                Global.DefaultValues.Def0DegStyle0Values.BrandMsgRect.Width,
                                                                                                                Global.DefaultValues.Def0DegStyle0Values.BrandMsgRect.Height),
                                                                    Global.DefaultValues.DefaultBrandMessageFont,
                                                                    Global.DefaultValues.DefaultBrandMessageFontColor("emerg"),
                                                                    Global.DefaultValues.DefaultBrandMessageTextAlignment,
                                                                    new string[] { Global.DefaultValues.DefaultBrandMessageText }, false, true, true, "[RGB565.EmergBrandMsg]", "PreviewText", "ID_EmergBrandMsg_", "BrandText");

            // An identical clock to the one on the main screen: same fixed box, color name and
            // format.
            groupEmergencyScreen.AddAnalogueClockRect(
                new System.Drawing.Rectangle(0, 0, 200, 200),
                false,
                true,
                "AnalogueClock",
                "Black",
                AnalogueClock.Formats.Big
            );

            // Selects entry 7 of the state message list built above. If no rect has that item
            // name, First throws InvalidOperationException; if the rect is not a GenericMultiText,
            // the as cast gives null and the assignment throws. The empty catch swallows either
            // case, leaving the message at its default selection.
            try
            {
                ((groupEmergencyScreen.DisplayRects.First(obj => obj.ItemName == DisplayItem.LiftStateMessage)) as GenericMultiText).SelectedText = 7;
            }
            catch (Exception)
            {
            }

            // Collapses the fields group after every state rect and the message preselection are
            // in place.
            fieldsGroup.Collapse();

            // Runs last, after every rect exists, so the recomputed indexes cover the whole
            // emergency layout.
            groupEmergencyScreen.UpdatePositionIndexesFromActualPosition();
        }

        // Export project
        public static void ExportProject(string strExportedProjectNum, MainWindow mainWindow)
        {
            // The wait cursor stays on for the whole export; each early return below and the
            // normal end turn it off again after ending the log.
            mainWindow._SetWaitCursor(true);

            // Read once here and added to the progress total, so the bar also has room for one
            // step per installed font.
            int installedFontsCount = LordaLia.Drawing.DisplayRects.Utilities.Utilities.InstalledFontsCount;

            // The logger writes to the export text box, the status progress bar and the status
            // label, and keeps progress steps against the total passed to Init.
            TextLogger log = new TextLogger();
            log.SetLogTextBox(mainWindow.txtExportInfo);
            log.SetLogProgressBar(mainWindow.statusProgressBar);
            log.SetLogStatusLabel(mainWindow.statusLabel);
            // The progress total is the sum of images and font files for both screens, wav files
            // from the floor table and service messages, and installed fonts. For example, 40 + 3
            // + 10 + 1 + 12 + 5 + 2 gives 73 steps.
            log.Init(

                    mainWindow.groupMainScreen.CountTotalImagesToExport() +
                    mainWindow.groupMainScreen.CountTotalFontFilesToExport() +

                    mainWindow.groupEmergencyScreen.CountTotalImagesToExport() +
                    mainWindow.groupEmergencyScreen.CountTotalFontFilesToExport() +

                    Global.FloorTable.CountTotalWavsToExport() +
                    Global.ServiceMessages.CountTotalWavsToExport() +

                    installedFontsCount);

            // TrimEnd strips trailing backslashes only, so "C:\Out\" becomes "C:\Out" while a
            // trailing forward slash would stay. Paths below are built with forward slashes and
            // turned into backslashes where the file system or the archiver sees them.
            string strExportPath = Global.ExportPath.TrimEnd('\\');

            // Delete previous zipped firmware files
            if (File.Exists(string.Format("{0}\\graphics{1}.tar.bz2", strExportPath.Replace('/', '\\'), strExportedProjectNum)))
                try
                {
                    // Removes the archive left by an earlier export of the same project number.
                    // With number "3" the file is graphics3.tar.bz2 in the export folder.
                    File.Delete(string.Format("{0}\\graphics{1}.tar.bz2", strExportPath.Replace('/', '\\'), strExportedProjectNum));
                }
                catch (Exception)
                {
                    // A failed delete aborts the export before any folder or file has been
                    // written: the user gets the write access message, the log is cleared and
                    // closed, and the cursor is reset.
                    MessageBox.Show(Global.Strings("WRACCESSERR"), Global.AppTitle, MessageBoxButton.OK);
                    log.Clr();
                    log.EndLog();
                    mainWindow._SetWaitCursor(false);
                    return;
                }

            // Delete previous zipped generated images files
            if (File.Exists(string.Format("{0}\\srcimg{1}.tar.bz2", strExportPath.Replace('/', '\\'), strExportedProjectNum)))
                try
                {
                    // Same delete-or-abort step for the srcimg archive of this project number.
                    File.Delete(string.Format("{0}\\srcimg{1}.tar.bz2", strExportPath.Replace('/', '\\'), strExportedProjectNum));
                }
                catch (Exception)
                {
                    MessageBox.Show(Global.Strings("WRACCESSERR"), Global.AppTitle, MessageBoxButton.OK);
                    log.Clr();
                    log.EndLog();
                    mainWindow._SetWaitCursor(false);
                    return;
                }

            // Delete previous zipped voice files
            if (File.Exists(string.Format("{0}\\voicer{1}.tar.bz2", strExportPath.Replace('/', '\\'), strExportedProjectNum)))
                try
                {
                    // Same delete-or-abort step for the voicer archive of this project number.
                    File.Delete(string.Format("{0}\\voicer{1}.tar.bz2", strExportPath.Replace('/', '\\'), strExportedProjectNum));
                }
                catch (Exception)
                {
                    MessageBox.Show(Global.Strings("WRACCESSERR"), Global.AppTitle, MessageBoxButton.OK);
                    log.Clr();
                    log.EndLog();
                    mainWindow._SetWaitCursor(false);
                    return;
                }

            // The export folder is cleaned with false and then the output folders are created.
            // Because || short-circuits, CreateOutputPaths is skipped when cleaning fails, and a
            // false from either step aborts the export the same way a failed delete does.
            if (!mainWindow.CleanExportPath(strExportedProjectNum, log, false) ||
                !mainWindow.CreateOutputPaths(strExportedProjectNum, log))
            {
                log.Clr();
                log.EndLog();
                mainWindow._SetWaitCursor(false);
                return;
            }

            // Folder paths keep forward slashes and a trailing slash, so ExportPath "C:\Out" and
            // number "3" give "C:\Out/sys3/". The same number is used for the images, fonts,
            // voices and video folders below.
            string strFirmwareExportPath = string.Format("{0}/sys{1}/", strExportPath, strExportedProjectNum);
            string strImagesExportPath = string.Format("{0}/srcimg{1}/", strExportPath, strExportedProjectNum);
            string strFontsExportPath = string.Format("{0}/font{1}/", strExportPath, strExportedProjectNum);
            string strVoicesExportPath = string.Format("{0}/vox{1}/", strExportPath, strExportedProjectNum);
            string strPlayListsExportPath = string.Format("{0}/video{1}/", strExportPath, strExportedProjectNum);

            // Main screen images go into the sys folder using the main group's LCD rotation; its
            // fonts and playlist go into their own folders.
            mainWindow.groupMainScreen.ExportImages(strFirmwareExportPath, mainWindow.groupMainScreen.Mode.LCDRotation, log);
            mainWindow.groupMainScreen.ExportFontFiles(strFontsExportPath, log);
            mainWindow.groupMainScreen.ExportPlayList(strPlayListsExportPath, mainWindow.groupMainScreen.Mode.LCDRotation, log);

            // The emergency screen writes its images into the same sys folder and its fonts into
            // the same font folder as the main screen.
            mainWindow.groupEmergencyScreen.ExportImages(strFirmwareExportPath, mainWindow.groupMainScreen.Mode.LCDRotation, log);
            mainWindow.groupEmergencyScreen.ExportFontFiles(strFontsExportPath, log);

            // Floor and service message wavs both go to the vox folder, each call passing true.
            Global.FloorTable.ExportWavs(strVoicesExportPath, log, true);
            Global.ServiceMessages.ExportWavs(strVoicesExportPath, log, true);

            log.Log("\n\nWriting configuration file");

            // A failure writing the config file is reported in the on-screen log and in
            // Global.Log, but the export carries on to the archive steps.
            try
            {
                mainWindow.WriteExportConfigFile(strExportedProjectNum);
            }
            catch (Exception ex)
            {
                log.Log(string.Format("\t << ERROR >> => a problem occurred while esporting config.ini\n"));
                Global.Log(string.Format("Error exporting config.ini => {0}", ex.Message));
            }

            // Counts one progress step for the config file, whether or not writing it succeeded.
            log.IncrementProgress();

            log.Log(string.Format("\nCompressing files to graphics{0}.tar.bz2", strExportedProjectNum));

            // Failures saving the project file are only written to Global.Log; the on-screen log
            // shows nothing, and compression still runs.
            try
            {
                mainWindow.SaveProjectToExportPath(strExportedProjectNum);
            }
            catch (Exception ex)
            {
                Global.Log(string.Format("Error in SaveProjectToExportPath() => {0}", ex.Message));
            }

            // From here on the export path uses backslashes only, matching the paths handed to the
            // archiver.
            strExportPath = strExportPath.Replace('/', '\\');

            // The graphics archive gets the config and project files for this number as single
            // files, plus the sys and font folders. With number "3" these are config3.ini,
            // Project3.ssd, sys3 and font3.
            Global.CompressFolderInTarBz2FileUse7zip(
                strExportPath,
                string.Format("graphics{0}", strExportedProjectNum),
                new string[]
                {
                    string.Format("{0}\\config{1}.ini", strExportPath, strExportedProjectNum),
                    string.Format("{0}\\Project{1}.ssd", strExportPath, strExportedProjectNum)
                },
                new string[]
                {
                    string.Format("{0}\\sys{1}", strExportPath, strExportedProjectNum),
                    string.Format("{0}\\font{1}", strExportPath, strExportedProjectNum)
                },
                log);

            // The srcimg archive holds just the srcimg folder; null stands for no extra single
            // files.
            Global.CompressFolderInTarBz2FileUse7zip(strExportPath,
                string.Format("srcimg{0}", strExportedProjectNum),
                null,
                new string[]
                {
                    string.Format("{0}\\srcimg{1}", strExportPath, strExportedProjectNum)
                },
                log);

            // The voicer archive holds just the vox folder written by the two wav exports.
            Global.CompressFolderInTarBz2FileUse7zip(strExportPath,
                string.Format("voicer{0}", strExportedProjectNum),
                null,
                new string[]
                {
                    string.Format("{0}\\vox{1}", strExportPath, strExportedProjectNum)
                },
                log);

            // The final cleanup calls CleanExportPath with true, where the earlier call passed
            // false. Its return value is ignored and any exception is swallowed, so a failed
            // cleanup still ends with the Done message.
            log.Log(string.Format("\n\n{0}", Global.Strings("CLEANING_EXPORT_PATH")));

            try
            {
                mainWindow.CleanExportPath(strExportedProjectNum, log, true);
            }
            catch (Exception)
            {
            }

            log.Log("\nDone.\n\n\n");
            // Forces the progress bar to its maximum, so it ends full even when the counted steps
            // and the actual increments differ.
            log.Log("", (int)mainWindow.statusProgressBar.Maximum, true);
            log.EndLog();
            mainWindow._SetWaitCursor(false);
        }

        // ValueToMode
        public static WorkingModes ValueToWorkingMode(int value)
        {
            // Turns a stored integer from 0 to 26 into its working mode. Any other value, such as
            // -1 or 30, falls back to PROTOCOL_DEMO, the same mode as 0. A new mode needs a case
            // here and in WorkingModeToValue, or it round-trips as 0.
            switch (value)
            {
                case 0: return WorkingModes.PROTOCOL_DEMO;
                case 1: return WorkingModes.OP_MODE_1P;
                case 2: return WorkingModes.OP_MODE_BIN;
                case 3: return WorkingModes.OP_MODE_BNG;
                case 4: return WorkingModes.OP_MODE_BCD;
                case 5: return WorkingModes.PROTOCOL_GRAY;
                case 6: return WorkingModes.PROTOCOL_GRAY_S;
                case 7: return WorkingModes.PROTOCOL_RS485;
                case 8: return WorkingModes.PROTOCOL_CAN_W;
                case 9: return WorkingModes.PROTOCOL_SERIAL_V;
                case 10: return WorkingModes.PROTOCOL_SERIAL_K;
                case 11: return WorkingModes.PROTOCOL_SERIAL_O;
                case 12: return WorkingModes.PROTOCOL_SERIAL_KWA;
                case 13: return WorkingModes.PROTOCOL_SERIAL_VS;
                case 14: return WorkingModes.PROTOCOL_CAN_S;
                case 15: return WorkingModes.PROTOCOL_CAN_A;
                case 16: return WorkingModes.PROTOCOL_7_SEGS;
                case 17: return WorkingModes.PROTOCOL_CAN_AC;
                case 18: return WorkingModes.AUTONOMO_NO;
                case 19: return WorkingModes.AUTONOMO_NC;
                case 20: return WorkingModes.PROTOCOL_GRAY_5S;
                case 21: return WorkingModes.PROTOCOL_CAN_MV;
                case 22: return WorkingModes.PROTOCOL_CAN_VG;
                case 23: return WorkingModes.PROTOCOL_SERIAL_M;
                case 24: return WorkingModes.PROTOCOL_CAN_IG;
                case 25: return WorkingModes.PROTOCOL_SERIAL_E;
                case 26: return WorkingModes.PROTOCOL_BINARY_O;
                default: return WorkingModes.PROTOCOL_DEMO;
            }
        }

        // ModeToValue
        public static int WorkingModeToValue(WorkingModes workMode)
        {
            // Exact inverse of ValueToWorkingMode for the 27 listed modes, so
            // WorkingModeToValue(ValueToWorkingMode(n)) == n for n from 0 to 26. Any enum value
            // without a case maps to 0.
            switch (workMode)
            {
                case WorkingModes.PROTOCOL_DEMO: return 0;
                case WorkingModes.OP_MODE_1P: return 1;
                case WorkingModes.OP_MODE_BIN: return 2;
                case WorkingModes.OP_MODE_BNG: return 3;
                case WorkingModes.OP_MODE_BCD: return 4;
                case WorkingModes.PROTOCOL_GRAY: return 5;
                case WorkingModes.PROTOCOL_GRAY_S: return 6;
                case WorkingModes.PROTOCOL_RS485: return 7;
                case WorkingModes.PROTOCOL_CAN_W: return 8;
                case WorkingModes.PROTOCOL_SERIAL_V: return 9;
                case WorkingModes.PROTOCOL_SERIAL_K: return 10;
                case WorkingModes.PROTOCOL_SERIAL_O: return 11;
                case WorkingModes.PROTOCOL_SERIAL_KWA: return 12;
                case WorkingModes.PROTOCOL_SERIAL_VS: return 13;
                case WorkingModes.PROTOCOL_CAN_S: return 14;
                case WorkingModes.PROTOCOL_CAN_A: return 15;
                case WorkingModes.PROTOCOL_7_SEGS: return 16;
                case WorkingModes.PROTOCOL_CAN_AC: return 17;
                case WorkingModes.AUTONOMO_NO: return 18;
                case WorkingModes.AUTONOMO_NC: return 19;
                case WorkingModes.PROTOCOL_GRAY_5S: return 20;
                case WorkingModes.PROTOCOL_CAN_MV: return 21;
                case WorkingModes.PROTOCOL_CAN_VG: return 22;
                case WorkingModes.PROTOCOL_SERIAL_M: return 23;
                case WorkingModes.PROTOCOL_CAN_IG: return 24;
                case WorkingModes.PROTOCOL_SERIAL_E: return 25;
                case WorkingModes.PROTOCOL_BINARY_O: return 26;

                default: return 0;
            }
        }

        #region Language conversions

        /// <summary>
        /// Maps a menu language combo index from 0 to 7 to its language. Out-of-range indexes,
        /// including -1 for a combo with no selection, fall back to English. The case order must
        /// match the order of the combo items.
        /// </summary>
        public static TargetLanguages MenuLangComboIndexToLanguage(int value)
        {
            switch (value)
            {
                case 0: return TargetLanguages.En;
                case 1: return TargetLanguages.It;
                case 2: return TargetLanguages.Fr;
                case 3: return TargetLanguages.De;
                case 4: return TargetLanguages.Ru;
                case 5: return TargetLanguages.Es;
                case 6: return TargetLanguages.Pt;
                case 7: return TargetLanguages.Cz;
                default: return TargetLanguages.En;
            }
        }

        /// <summary>
        /// Inverse of MenuLangComboIndexToLanguage for the eight listed languages; any other enum
        /// value maps to index 0, English.
        /// </summary>
        public static int LanguageToMenuLangComboIndex(TargetLanguages language)
        {
            switch (language)
            {
                case TargetLanguages.En: return 0;
                case TargetLanguages.It: return 1;
                case TargetLanguages.Fr: return 2;
                case TargetLanguages.De: return 3;
                case TargetLanguages.Ru: return 4;
                case TargetLanguages.Es: return 5;
                case TargetLanguages.Pt: return 6;
                case TargetLanguages.Cz: return 7;
                default: return 0;
            }
        }

        #endregion

        /// <summary>
        /// Maps an animation combo index from 0 to 3 to its animation type in the order None,
        /// Frames, Fluid, Blinking. Any other index, such as -1, gives None.
        /// </summary>
        public static AnimatedImageDisplayRect.AnimationTypes AnimationModeComboIndexToEnumValue(int value)
        {
            switch (value)
            {
                case 0: return AnimatedImageDisplayRect.AnimationTypes.None;
                case 1: return AnimatedImageDisplayRect.AnimationTypes.Frames;
                case 2: return AnimatedImageDisplayRect.AnimationTypes.Fluid;
                case 3: return AnimatedImageDisplayRect.AnimationTypes.Blinking;
                default: return AnimatedImageDisplayRect.AnimationTypes.None;
            }
        }

        /// <summary>
        /// Inverse of AnimationModeComboIndexToEnumValue for the four listed types; any other enum
        /// value maps to index 0, the same as None.
        /// </summary>
        public static int AnimationModeEnumValueToComboIndex(AnimatedImageDisplayRect.AnimationTypes animationMode)
        {
            switch (animationMode)
            {
                case AnimatedImageDisplayRect.AnimationTypes.None: return 0;
                case AnimatedImageDisplayRect.AnimationTypes.Frames: return 1;
                case AnimatedImageDisplayRect.AnimationTypes.Fluid: return 2;
                case AnimatedImageDisplayRect.AnimationTypes.Blinking: return 3;
                default: return 0;
            }
        }
    }
}
