/*
 * Supplies default screen geometry and text styling for the display editor. Two style-0 rectangle
 * sets, one for horizontal and one for vertical placement, start with hard-coded coordinates.
 * LoadStyles then overwrites them from styles.xml beside the executable, handing each XML element
 * to SetDefaultRectValues, which picks the target property by element name. SetRectLimits
 * separately pushes a movement boundary onto every display rect of the main and emergency screens
 * held by the application window. The remaining members return default fonts, colours, alignments
 * and sample texts, many chosen by the Resolution setting and, for colours, by whether the screen
 * name is "emerg". The rectangle sets are mutable shared state: rects missing from the XML keep
 * their constructor values, and a second LoadStyles call writes over the first without resetting
 * anything.
 */
using System;
using System.Linq;
using System.Drawing;
using LordaLia.Drawing.DisplayRects;

namespace TFTDisplayEditor_7_inches
{
    /// <summary>
    /// Owns the two style-0 rectangle sets and answers every default-value question for the editor.
    /// Nothing here is static, so each instance has its own sets and its own LoadStyles results.
    /// </summary>
    public class DefaultValuesClass
    {
        /// <summary>
        /// One full set of item rectangles for a layout. The fields are protected so subclasses can
        /// replace them in their constructors, and LoadStyles writes into them only through these
        /// public properties. Int32Rect is a struct, so each rect getter returns a copy and
        /// changing that copy leaves the stored value alone; the two array properties instead
        /// return the stored array itself, and writing an element through them changes the set.
        /// </summary>
        public class DefaultValuesGroup
        {
            /// <summary>
            /// Filled from the XML element named BackgroundRect.
            /// </summary>
            public System.Windows.Int32Rect BackgroundRect        // default values for screen design reset
            {
                get { return m_BackgroundRect; }
                set { m_BackgroundRect = value; }
            }
            /// <summary>
            /// Filled from the XML element DefaultUserBkGndRect, not from an element named after
            /// this property.
            /// </summary>
            public System.Windows.Int32Rect DefaultBackgroundRect        // lower layer values for screen design backup
            {
                get { return m_DefaultgroundRect; }
                set { m_DefaultgroundRect = value; }
            }
            public System.Windows.Int32Rect LiftDirRect        // default values for screen design reset
            {
                get { return m_LiftDirRect; }
                set { m_LiftDirRect = value; }
            }
            /// <summary>
            /// SetDefaultRectValues writes into this array by index, so if the setter swaps in a
            /// shorter array, XML indexes at or beyond its length are ignored without error.
            /// </summary>
            public System.Windows.Int32Rect[] LiftStateRects        // default values for screen design reset
            {
                get { return m_LiftStateRects; }
                set { m_LiftStateRects = value; }
            }

            public System.Windows.Int32Rect LiftStateMsgRect        // default values for screen design reset
            {
                get { return m_LiftStateMsgRect; }
                set { m_LiftStateMsgRect = value; }
            }

            /// <summary>
            /// Filled from the XML element WeekMsgRect, whose name differs from this property's.
            /// </summary>
            public System.Windows.Int32Rect WeekdayMsgRect        // default values for screen design reset
            {
                get { return m_WeekMsgRect; }
                set { m_WeekMsgRect = value; }
            }

            public System.Windows.Int32Rect DateMsgRect        // default values for screen design reset
            {
                get { return m_DateMsgRect; }
                set { m_DateMsgRect = value; }
            }

            public System.Windows.Int32Rect TimeMsgRect        // default values for screen design reset
            {
                get { return m_TimeMsgRect; }
                set { m_TimeMsgRect = value; }
            }

            public System.Windows.Int32Rect TemperatureMsgRect        // default values for screen design reset
            {
                get { return m_TemperatureMsgRect; }
                set { m_TemperatureMsgRect = value; }
            }

            public System.Windows.Int32Rect FloorMsgRect        // default values for screen design reset
            {
                get { return m_FloorMsgRect; }
                set { m_FloorMsgRect = value; }
            }

            public System.Windows.Int32Rect FloorDescMsgRect        // default values for screen design reset
            {
                get { return m_FloorDescMsgRect; }
                set { m_FloorDescMsgRect = value; }
            }

            /// <summary>
            /// Filled from the XML element CEImageRect; the neighbouring CeTextRect is filled from
            /// CETextRect, so the XML spelling uses capital E.
            /// </summary>
            public System.Windows.Int32Rect CeImageRect        // default values for screen design reset
            {
                get { return m_CeImageRect; }
                set { m_CeImageRect = value; }
            }

            public System.Windows.Int32Rect CeTextRect        // default values for screen design reset
            {
                get { return m_CeTextRect; }
                set { m_CeTextRect = value; }
            }

            public System.Windows.Int32Rect LogoImageRect        // default values for screen design reset
            {
                get { return m_LogoImageRect; }
                set { m_LogoImageRect = value; }
            }

            /// <summary>
            /// Filled from the XML element SerialNumberMsgRect.
            /// </summary>
            public System.Windows.Int32Rect SerialNumberRect        // default values for screen design reset
            {
                get { return m_SerialNumberRect; }
                set { m_SerialNumberRect = value; }
            }

            public System.Windows.Int32Rect CapacityMsgRect        // default values for screen design reset
            {
                get { return m_CapacityMsgRect; }
                set { m_CapacityMsgRect = value; }
            }

            public System.Windows.Int32Rect PersonsMsgRect        // default values for screen design reset
            {
                get { return m_PersonsMsgRect; }
                set { m_PersonsMsgRect = value; }
            }

            /// <summary>
            /// Indexed from EmergLiftStateRectN elements like LiftStateRects, but that branch reads
            /// the index on every resolution.
            /// </summary>
            public System.Windows.Int32Rect[] EmergLiftStateRects        // default values for screen design reset
            {
                get { return m_EmergLiftStateRects; }
                set { m_EmergLiftStateRects = value; }
            }

            public System.Windows.Int32Rect EmergLiftStateMsgRect        // default values for screen design reset
            {
                get { return m_EmergLiftStateMsgRect; }
                set { m_EmergLiftStateMsgRect = value; }
            }


            public System.Windows.Int32Rect JollyMsgRect        // default values for screen design reset
            {
                get { return m_JollyMsgRect; }
                set { m_JollyMsgRect = value; }
            }

            public System.Windows.Int32Rect BuildYearMsgRect        // default values for screen design reset
            {
                get { return m_BuildYearMsgRect; }
                set { m_BuildYearMsgRect = value; }
            }

            public System.Windows.Int32Rect BrandMsgRect        // default values for screen design reset
            {
                get { return m_BrandMsgRect; }
                set { m_BrandMsgRect = value; }
            }

            /// <summary>
            /// No XML element maps to CustomImageRect, CustomAnimationRect or CustomTextRect, so
            /// they hold only constructor values or whatever a caller assigns through the setters.
            /// </summary>
            public System.Windows.Int32Rect CustomImageRect        // default values for screen design reset
            {
                get { return m_CustomImageRect; }
                set { m_CustomImageRect = value; }
            }

            public System.Windows.Int32Rect CustomAnimationRect        // default values for screen design reset
            {
                get { return m_CustomAnimationRect; }
                set { m_CustomAnimationRect = value; }
            }

            public System.Windows.Int32Rect CustomTextRect        // default values for screen design reset
            {
                get { return m_CustomTextRect; }
                set { m_CustomTextRect = value; }
            }


            /// <summary>
            /// Field initializers run before a subclass constructor body, so in both subclasses
            /// below these starting values are overwritten immediately; a plain DefaultValuesGroup
            /// instance is the only thing that keeps them. Each rect is left, top, width, height,
            /// in the same units as the 800 by 480 background area.
            /// </summary>
            protected System.Windows.Int32Rect m_BackgroundRect = new System.Windows.Int32Rect(0, 0, 800, 480);        // Default values in case of an error
            protected System.Windows.Int32Rect m_DefaultgroundRect = new System.Windows.Int32Rect(0, 0, 800, 480);        // Default values in case of an error
            protected System.Windows.Int32Rect m_LiftDirRect = new System.Windows.Int32Rect(490, 107, 104, 220);        // Default values in case of an error
            /// <summary>
            /// Twenty-one entries of 77 by 83 on a grid: indexes 0-1 at (6,107), 2-3 at (90,107),
            /// 4-5 at (6,196), 6-7 at (90,196), 8-9 at (6,285), and 10 through 20 all at (90,285).
            /// The array length caps the highest index an XML LiftStateRectN element can reach at
            /// 20.
            /// </summary>
            protected System.Windows.Int32Rect[] m_LiftStateRects = new System.Windows.Int32Rect[21] {  new System.Windows.Int32Rect(6, 107, 77, 83), new System.Windows.Int32Rect(6, 107, 77, 83), new System.Windows.Int32Rect(90, 107, 77, 83), new System.Windows.Int32Rect(90, 107, 77, 83),
                                                                                                               new System.Windows.Int32Rect(6, 196, 77, 83), new System.Windows.Int32Rect(6, 196, 77, 83), new System.Windows.Int32Rect(90, 196, 77, 83), new System.Windows.Int32Rect(90, 196, 77, 83),
                                                                                                               new System.Windows.Int32Rect(6, 285, 77, 83), new System.Windows.Int32Rect(6, 285, 77, 83), new System.Windows.Int32Rect(90, 285, 77, 83), new System.Windows.Int32Rect(90, 285, 77, 83),
                                                                                                               new System.Windows.Int32Rect(90, 285, 77, 83), new System.Windows.Int32Rect(90, 285, 77, 83), new System.Windows.Int32Rect(90, 285, 77, 83), new System.Windows.Int32Rect(90, 285, 77, 83),
                                                                                                               new System.Windows.Int32Rect(90, 285, 77, 83), new System.Windows.Int32Rect(90, 285, 77, 83), new System.Windows.Int32Rect(90, 285, 77, 83), new System.Windows.Int32Rect(90, 285, 77, 83),
                                                                                                               new System.Windows.Int32Rect(90, 285, 77, 83) };

            protected System.Windows.Int32Rect m_LiftStateMsgRect = new System.Windows.Int32Rect(89, 249, 300, 23);        // Default values in case of an error
            protected System.Windows.Int32Rect m_WeekMsgRect = new System.Windows.Int32Rect(0, 0, 300, 23);        // Default values in case of an error
            protected System.Windows.Int32Rect m_DateMsgRect = new System.Windows.Int32Rect(0, 0, 156, 24);        // Default values in case of an error
            protected System.Windows.Int32Rect m_TimeMsgRect = new System.Windows.Int32Rect(0, 30, 62, 24);        // Default values in case of an error
            protected System.Windows.Int32Rect m_TemperatureMsgRect = new System.Windows.Int32Rect(746, 6, 54, 24);  // Default values in case of an error
            protected System.Windows.Int32Rect m_FloorMsgRect = new System.Windows.Int32Rect(173, 152, 311, 223);        // Default values in case of an error
            protected System.Windows.Int32Rect m_FloorDescMsgRect = new System.Windows.Int32Rect(173, 107, 311, 39);        // Default values in case of an error
            protected System.Windows.Int32Rect m_CeImageRect = new System.Windows.Int32Rect(628, 324, 80, 44);        // Default values in case of an error
            protected System.Windows.Int32Rect m_CeTextRect = new System.Windows.Int32Rect(714, 324, 80, 44);        // Default values in case of an error
            protected System.Windows.Int32Rect m_LogoImageRect = new System.Windows.Int32Rect(6, 6, 160, 95);        // Default values in case of an error
            protected System.Windows.Int32Rect m_SerialNumberRect = new System.Windows.Int32Rect(628, 107, 166, 204);        // Default values in case of an error
            /// <summary>
            /// CapacityMsgRect and PersonsMsgRect start on the same area (6,374,358,64), and the
            /// jolly, build-year and brand rects below also share one area, (0,219,156,19).
            /// </summary>
            protected System.Windows.Int32Rect m_CapacityMsgRect = new System.Windows.Int32Rect(6, 374, 358, 64);        // Default values in case of an error
            protected System.Windows.Int32Rect m_PersonsMsgRect = new System.Windows.Int32Rect(6, 374, 358, 64);         // Default values in case of an error
            protected System.Windows.Int32Rect m_JollyMsgRect = new System.Windows.Int32Rect(0, 219, 156, 19);         // Default values in case of an error
            protected System.Windows.Int32Rect m_BuildYearMsgRect = new System.Windows.Int32Rect(0, 219, 156, 19);         // Default values in case of an error
            protected System.Windows.Int32Rect m_BrandMsgRect = new System.Windows.Int32Rect(0, 219, 156, 19);         // Default values in case of an error
            /// <summary>
            /// Same grid as m_LiftStateRects except index 7, which sits at (360,164) instead of
            /// (90,196).
            /// </summary>
            protected System.Windows.Int32Rect[] m_EmergLiftStateRects = new System.Windows.Int32Rect[21] {  new System.Windows.Int32Rect(6, 107, 77, 83), new System.Windows.Int32Rect(6, 107, 77, 83), new System.Windows.Int32Rect(90, 107, 77, 83), new System.Windows.Int32Rect(90, 107, 77, 83),
                                                                                                               new System.Windows.Int32Rect(6, 196, 77, 83), new System.Windows.Int32Rect(6, 196, 77, 83), new System.Windows.Int32Rect(90, 196, 77, 83), new System.Windows.Int32Rect(360, 164, 77, 83),
                                                                                                               new System.Windows.Int32Rect(6, 285, 77, 83), new System.Windows.Int32Rect(6, 285, 77, 83), new System.Windows.Int32Rect(90, 285, 77, 83), new System.Windows.Int32Rect(90, 285, 77, 83),
                                                                                                               new System.Windows.Int32Rect(90, 285, 77, 83), new System.Windows.Int32Rect(90, 285, 77, 83), new System.Windows.Int32Rect(90, 285, 77, 83), new System.Windows.Int32Rect(90, 285, 77, 83),
                                                                                                               new System.Windows.Int32Rect(90, 285, 77, 83), new System.Windows.Int32Rect(90, 285, 77, 83), new System.Windows.Int32Rect(90, 285, 77, 83), new System.Windows.Int32Rect(90, 285, 77, 83),
                                                                                                               new System.Windows.Int32Rect(90, 285, 77, 83) };

            protected System.Windows.Int32Rect m_EmergLiftStateMsgRect = new System.Windows.Int32Rect(250, 290, 300, 23);        // Default values in case of an error
            protected System.Windows.Int32Rect m_CustomImageRect = new System.Windows.Int32Rect(0, 0, 84, 84);        // Default values in case of an error
            protected System.Windows.Int32Rect m_CustomAnimationRect = new System.Windows.Int32Rect(0, 0, 84, 84);        // Default values in case of an error
            protected System.Windows.Int32Rect m_CustomTextRect = new System.Windows.Int32Rect(0, 0, 120, 80);        // Default values in case of an error
        }

        /// <summary>
        /// Style-0 set for horizontal placement; LoadStyles fills it from placement elements whose
        /// orientation attribute is exactly "horizontal".
        /// </summary>
        public class Def0DegStyle0ValuesClass : DefaultValuesGroup
        {
            /// <summary>
            /// Reassigns every field with new objects, including new arrays, so this instance never
            /// shares an array with another group. Compared with the base initializers only three
            /// rects move: week to (89,249), date to (226,438) and time to (398,438). Date and time
            /// therefore sit on one row whose bottom edge is 438 + 24 = 462, inside the 480 height.
            /// </summary>
            public Def0DegStyle0ValuesClass()
            {
                m_BackgroundRect = new System.Windows.Int32Rect(0, 0, 800, 480);        // Default values in case of an error
                m_DefaultgroundRect = new System.Windows.Int32Rect(0, 0, 800, 480);        // Default values in case of an error
                m_LiftDirRect = new System.Windows.Int32Rect(490, 107, 104, 220);        // Default values in case of an error
                m_LiftStateRects = new System.Windows.Int32Rect[21] {  new System.Windows.Int32Rect(6, 107, 77, 83), new System.Windows.Int32Rect(6, 107, 77, 83), new System.Windows.Int32Rect(90, 107, 77, 83), new System.Windows.Int32Rect(90, 107, 77, 83),
                                                                        new System.Windows.Int32Rect(6, 196, 77, 83), new System.Windows.Int32Rect(6, 196, 77, 83), new System.Windows.Int32Rect(90, 196, 77, 83), new System.Windows.Int32Rect(90, 196, 77, 83),
                                                                        new System.Windows.Int32Rect(6, 285, 77, 83), new System.Windows.Int32Rect(6, 285, 77, 83), new System.Windows.Int32Rect(90, 285, 77, 83), new System.Windows.Int32Rect(90, 285, 77, 83),
                                                                        new System.Windows.Int32Rect(90, 285, 77, 83), new System.Windows.Int32Rect(90, 285, 77, 83), new System.Windows.Int32Rect(90, 285, 77, 83), new System.Windows.Int32Rect(90, 285, 77, 83),
                                                                        new System.Windows.Int32Rect(90, 285, 77, 83), new System.Windows.Int32Rect(90, 285, 77, 83), new System.Windows.Int32Rect(90, 285, 77, 83), new System.Windows.Int32Rect(90, 285, 77, 83),
                                                                        new System.Windows.Int32Rect(90, 285, 77, 83) };

                m_LiftStateMsgRect = new System.Windows.Int32Rect(89, 249, 300, 23);        // Default values in case of an error
                m_WeekMsgRect = new System.Windows.Int32Rect(89, 249, 300, 23);        // Default values in case of an error
                m_DateMsgRect = new System.Windows.Int32Rect(226, 438, 156, 24);        // Default values in case of an error
                m_TimeMsgRect = new System.Windows.Int32Rect(398, 438, 62, 24);        // Default values in case of an error
                m_TemperatureMsgRect = new System.Windows.Int32Rect(746, 6, 54, 24);  // Default values in case of an error
                m_FloorMsgRect = new System.Windows.Int32Rect(173, 152, 311, 223);        // Default values in case of an error
                m_FloorDescMsgRect = new System.Windows.Int32Rect(173, 107, 311, 39);        // Default values in case of an error
                m_CeImageRect = new System.Windows.Int32Rect(628, 324, 80, 44);        // Default values in case of an error
                m_CeTextRect = new System.Windows.Int32Rect(714, 324, 80, 44);        // Default values in case of an error
                m_LogoImageRect = new System.Windows.Int32Rect(6, 6, 160, 95);        // Default values in case of an error
                m_SerialNumberRect = new System.Windows.Int32Rect(628, 107, 166, 204);        // Default values in case of an error
                m_CapacityMsgRect = new System.Windows.Int32Rect(6, 374, 358, 64);        // Default values in case of an error
                m_PersonsMsgRect = new System.Windows.Int32Rect(6, 374, 358, 64);         // Default values in case of an error
                m_JollyMsgRect = new System.Windows.Int32Rect(0, 219, 156, 19);         // Default values in case of an error
                m_BuildYearMsgRect = new System.Windows.Int32Rect(0, 219, 156, 19);         // Default values in case of an error
                m_BrandMsgRect = new System.Windows.Int32Rect(0, 219, 156, 19);         // Default values in case of an error
                m_EmergLiftStateRects = new System.Windows.Int32Rect[21] {  new System.Windows.Int32Rect(6, 107, 77, 83), new System.Windows.Int32Rect(6, 107, 77, 83), new System.Windows.Int32Rect(90, 107, 77, 83), new System.Windows.Int32Rect(90, 107, 77, 83),
                                                                        new System.Windows.Int32Rect(6, 196, 77, 83), new System.Windows.Int32Rect(6, 196, 77, 83), new System.Windows.Int32Rect(90, 196, 77, 83), new System.Windows.Int32Rect(360, 164, 77, 83),
                                                                        new System.Windows.Int32Rect(6, 285, 77, 83), new System.Windows.Int32Rect(6, 285, 77, 83), new System.Windows.Int32Rect(90, 285, 77, 83), new System.Windows.Int32Rect(90, 285, 77, 83),
                                                                        new System.Windows.Int32Rect(90, 285, 77, 83), new System.Windows.Int32Rect(90, 285, 77, 83), new System.Windows.Int32Rect(90, 285, 77, 83), new System.Windows.Int32Rect(90, 285, 77, 83),
                                                                        new System.Windows.Int32Rect(90, 285, 77, 83), new System.Windows.Int32Rect(90, 285, 77, 83), new System.Windows.Int32Rect(90, 285, 77, 83), new System.Windows.Int32Rect(90, 285, 77, 83),
                                                                        new System.Windows.Int32Rect(90, 285, 77, 83) };

                m_EmergLiftStateMsgRect = new System.Windows.Int32Rect(250, 290, 300, 23);        // Default values in case of an error
                m_CustomImageRect = new System.Windows.Int32Rect(0, 0, 84, 84);        // Default values in case of an error
                m_CustomAnimationRect = new System.Windows.Int32Rect(0, 0, 84, 84);        // Default values in case of an error
                m_CustomTextRect = new System.Windows.Int32Rect(0, 0, 120, 80);        // Default values in case of an error
            }
        }

        /// <summary>
        /// Style-0 set for vertical placement; LoadStyles fills it from placement elements whose
        /// orientation attribute is exactly "vertical".
        /// </summary>
        public class Def90DegStyle0ValuesClass : DefaultValuesGroup
        {
            /// <summary>
            /// Also reassigns every field. Relative to the base initializers it moves the week rect
            /// to (89,249) and the date rect to (0,6), and lowers the jolly, build-year and brand
            /// rects from top 219 to top 403. The time rect keeps (0,30), directly under the date
            /// rect, whose 24 height ends at 6 + 24 = 30.
            /// </summary>
            public Def90DegStyle0ValuesClass()
            {
                m_BackgroundRect = new System.Windows.Int32Rect(0, 0, 800, 480);        // Default values in case of an error
                m_DefaultgroundRect = new System.Windows.Int32Rect(0, 0, 800, 480);        // Default values in case of an error
                m_LiftDirRect = new System.Windows.Int32Rect(490, 107, 104, 220);        // Default values in case of an error
                m_LiftStateRects = new System.Windows.Int32Rect[21] {  new System.Windows.Int32Rect(6, 107, 77, 83), new System.Windows.Int32Rect(6, 107, 77, 83), new System.Windows.Int32Rect(90, 107, 77, 83), new System.Windows.Int32Rect(90, 107, 77, 83),
                                                                        new System.Windows.Int32Rect(6, 196, 77, 83), new System.Windows.Int32Rect(6, 196, 77, 83), new System.Windows.Int32Rect(90, 196, 77, 83), new System.Windows.Int32Rect(90, 196, 77, 83),
                                                                        new System.Windows.Int32Rect(6, 285, 77, 83), new System.Windows.Int32Rect(6, 285, 77, 83), new System.Windows.Int32Rect(90, 285, 77, 83), new System.Windows.Int32Rect(90, 285, 77, 83),
                                                                        new System.Windows.Int32Rect(90, 285, 77, 83), new System.Windows.Int32Rect(90, 285, 77, 83), new System.Windows.Int32Rect(90, 285, 77, 83), new System.Windows.Int32Rect(90, 285, 77, 83),
                                                                        new System.Windows.Int32Rect(90, 285, 77, 83), new System.Windows.Int32Rect(90, 285, 77, 83), new System.Windows.Int32Rect(90, 285, 77, 83), new System.Windows.Int32Rect(90, 285, 77, 83),
                                                                        new System.Windows.Int32Rect(90, 285, 77, 83) };

                m_LiftStateMsgRect = new System.Windows.Int32Rect(89, 249, 300, 23);        // Default values in case of an error
                m_WeekMsgRect = new System.Windows.Int32Rect(89, 249, 300, 23);        // Default values in case of an error
                m_DateMsgRect = new System.Windows.Int32Rect(0, 6, 156, 24);        // Default values in case of an error
                m_TimeMsgRect = new System.Windows.Int32Rect(0, 30, 62, 24);        // Default values in case of an error
                m_TemperatureMsgRect = new System.Windows.Int32Rect(746, 6, 54, 24);  // Default values in case of an error
                m_FloorMsgRect = new System.Windows.Int32Rect(173, 152, 311, 223);        // Default values in case of an error
                m_FloorDescMsgRect = new System.Windows.Int32Rect(173, 107, 311, 39);        // Default values in case of an error
                m_CeImageRect = new System.Windows.Int32Rect(628, 324, 80, 44);        // Default values in case of an error
                m_CeTextRect = new System.Windows.Int32Rect(714, 324, 80, 44);        // Default values in case of an error
                m_LogoImageRect = new System.Windows.Int32Rect(6, 6, 160, 95);        // Default values in case of an error
                m_SerialNumberRect = new System.Windows.Int32Rect(628, 107, 166, 204);        // Default values in case of an error
                m_CapacityMsgRect = new System.Windows.Int32Rect(6, 374, 358, 64);        // Default values in case of an error
                m_PersonsMsgRect = new System.Windows.Int32Rect(6, 374, 358, 64);         // Default values in case of an error
                m_JollyMsgRect = new System.Windows.Int32Rect(0, 403, 156, 19);         // Default values in case of an error
                m_BuildYearMsgRect = new System.Windows.Int32Rect(0, 403, 156, 19);         // Default values in case of an error
                m_BrandMsgRect = new System.Windows.Int32Rect(0, 403, 156, 19);         // Default values in case of an error
                m_EmergLiftStateRects = new System.Windows.Int32Rect[21] {  new System.Windows.Int32Rect(6, 107, 77, 83), new System.Windows.Int32Rect(6, 107, 77, 83), new System.Windows.Int32Rect(90, 107, 77, 83), new System.Windows.Int32Rect(90, 107, 77, 83),
                                                                        new System.Windows.Int32Rect(6, 196, 77, 83), new System.Windows.Int32Rect(6, 196, 77, 83), new System.Windows.Int32Rect(90, 196, 77, 83), new System.Windows.Int32Rect(360, 164, 77, 83),
                                                                        new System.Windows.Int32Rect(6, 285, 77, 83), new System.Windows.Int32Rect(6, 285, 77, 83), new System.Windows.Int32Rect(90, 285, 77, 83), new System.Windows.Int32Rect(90, 285, 77, 83),
                                                                        new System.Windows.Int32Rect(90, 285, 77, 83), new System.Windows.Int32Rect(90, 285, 77, 83), new System.Windows.Int32Rect(90, 285, 77, 83), new System.Windows.Int32Rect(90, 285, 77, 83),
                                                                        new System.Windows.Int32Rect(90, 285, 77, 83), new System.Windows.Int32Rect(90, 285, 77, 83), new System.Windows.Int32Rect(90, 285, 77, 83), new System.Windows.Int32Rect(90, 285, 77, 83),
                                                                        new System.Windows.Int32Rect(90, 285, 77, 83) };

                m_EmergLiftStateMsgRect = new System.Windows.Int32Rect(250, 290, 300, 23);        // Default values in case of an error
                m_CustomImageRect = new System.Windows.Int32Rect(0, 0, 84, 84);        // Default values in case of an error
                m_CustomAnimationRect = new System.Windows.Int32Rect(0, 0, 84, 84);        // Default values in case of an error
                m_CustomTextRect = new System.Windows.Int32Rect(0, 0, 120, 80);        // Default values in case of an error
            }
        }

        /// <summary>
        /// Both sets are built when this object is constructed and hold constructor values until
        /// LoadStyles runs. They are public fields, so a caller can replace a whole set; LoadStyles
        /// then writes into the replacement.
        /// </summary>
        public Def0DegStyle0ValuesClass Def0DegStyle0Values = new Def0DegStyle0ValuesClass();
        public Def90DegStyle0ValuesClass Def90DegStyle0Values = new Def90DegStyle0ValuesClass();

        /// <summary>
        /// Reads styles.xml and copies every rectangle defined for style 0 into the matching set.
        /// The argument is an element name searched anywhere in the document; the first match is
        /// used, and First throws InvalidOperationException when there is none. Nothing is reset
        /// beforehand, and an exception part way through leaves the elements already processed
        /// written.
        /// </summary>
        public void LoadStyles(string wichTFT)
        {
            // BaseDirectory normally ends with a directory separator, which is why the file name
            // is appended directly. XDocument.Load throws if the file is missing or is not
            // well-formed XML.
            System.Xml.Linq.XDocument xDoc = System.Xml.Linq.XDocument.Load(string.Format("{0}styles.xml", AppDomain.CurrentDomain.BaseDirectory));
            System.Xml.Linq.XElement allTFTs = xDoc.Descendants(wichTFT).First();  // "PI7 Classic" 
            // Only direct children named style are visited; style elements nested deeper under the
            // chosen element are not read.
            var styles = allTFTs.Elements("style");
            int StyleNumber = 0;
            String PlacementNumber;
            foreach (var style in styles)
            {
                // The id is parsed for every style before the style-0 test, so each style element
                // needs an integer id attribute; a missing attribute or non-numeric text throws
                // and ends the whole load.
                StyleNumber = int.Parse(style.Attribute("id").Value);
                foreach (var placement in style.Elements("placement"))
                {
                    // Compared below with exact, case-sensitive strings; any other value, for
                    // example "Horizontal", causes the whole placement to be skipped.
                    PlacementNumber = placement.Attribute("orientation").Value;
                    // DescendantNodes walks nested nodes in document order, so a later element
                    // with the same name overwrites an earlier one in the same set.
                    foreach (var rect in placement.DescendantNodes())
                    {
                        // Comment nodes inside a placement are skipped so they are not handed on
                        // as rectangles.
                        if (rect.NodeType != System.Xml.XmlNodeType.Comment)
                        {
                            // Only style 0 has a destination; other styles are read for their id
                            // and otherwise ignored.
                            if (StyleNumber == 0)
                            {
                                // Horizontal placements go to the 0-degree set and vertical ones
                                // to the 90-degree set.
                                if (PlacementNumber == "horizontal")
                                {
                                    // The element name is passed as a string along with the
                                    // element, and SetDefaultRectValues chooses the property from
                                    // that name. Example: <FloorMsgRect left="173" top="152"
                                    // width="311" height="223"/> under a horizontal style-0
                                    // placement sets Def0DegStyle0Values.FloorMsgRect to
                                    // (173,152,311,223).
                                    SetDefaultRectValues(Def0DegStyle0Values, (rect as System.Xml.Linq.XElement).Name.ToString(), (rect as System.Xml.Linq.XElement));
                                }
                                else if (PlacementNumber == "vertical")
                                {
                                    SetDefaultRectValues(Def90DegStyle0Values, (rect as System.Xml.Linq.XElement).Name.ToString(), (rect as System.Xml.Linq.XElement));
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Maps one XML element onto one property of the given set. The four attributes are parsed
        /// before the name is checked, so even an element whose name matches no branch must carry
        /// integer left, top, width and height values, or the parse throws. Name matching is exact
        /// and case-sensitive, and a name that matches no branch changes nothing.
        /// </summary>
        private void SetDefaultRectValues(DefaultValuesGroup toStyleAndPlacement, String Rect, System.Xml.Linq.XElement Values)
        {
           // XElement.Attribute returns null for a missing attribute, so reading .Value then
           // throws NullReferenceException; int.Parse throws FormatException for non-integer text.
           System.Windows.Int32Rect TheRect = new System.Windows.Int32Rect(int.Parse(Values.Attribute("left").Value), int.Parse(Values.Attribute("top").Value), int.Parse(Values.Attribute("width").Value), int.Parse(Values.Attribute("height").Value));

            if (Rect == "BackgroundRect")
            {
                toStyleAndPlacement.BackgroundRect = TheRect;
            }
            else if (Rect == "LiftDirRect")
            {
                toStyleAndPlacement.LiftDirRect = TheRect;
            }
            else if (Rect == "LiftStateMsgRect")
            {
                toStyleAndPlacement.LiftStateMsgRect = TheRect;
            }
            else if (Rect == "EmergLiftStateMsgRect")
            {
                toStyleAndPlacement.EmergLiftStateMsgRect = TheRect;
            }
            else if (Rect.StartsWith("LiftStateRect"))
            {
                // Only TFT70P uses the index. Example: LiftStateRect5 gives Substring(13, 1) =
                // "5", so LiftStateRects[5] is set. A non-numeric suffix, or a bare LiftStateRect
                // with an empty suffix, fails TryParse and changes nothing; index 21 or more fails
                // the length check.
                if (Properties.Settings.Default.Resolution == "TFT70P")
                {
                    int result = 0;
                    if (int.TryParse(Rect.Substring(13, Rect.Length - 13), out result))
                    {
                        // The length is 21 unless a caller has swapped in another array through
                        // the setter.
                        if (result < toStyleAndPlacement.LiftStateRects.Length)
                        {
                            toStyleAndPlacement.LiftStateRects[result] = TheRect;
                            return;
                        }
                    }
                }
                else
                {
                    // On every other resolution the suffix is not read: each LiftStateRect element
                    // writes entry 0, so the last one in document order wins and entries 1 to 20
                    // keep their defaults.
                    toStyleAndPlacement.LiftStateRects[0] = TheRect;
                    return;
                }
            }
            else if (Rect.StartsWith("EmergLiftStateRect"))
            {
                int result = 0;
                // EmergLiftStateRect is 18 characters, so EmergLiftStateRect7 yields index 7. This
                // branch does not check the resolution, so it always uses the suffix.
                // EmergLiftStateMsgRect is matched exactly above and does not start with this
                // prefix, so the two never collide.
                if (int.TryParse(Rect.Substring(18, Rect.Length - 18), out result))
                {
                    if (result < toStyleAndPlacement.EmergLiftStateRects.Length)
                    {
                        toStyleAndPlacement.EmergLiftStateRects[result] = TheRect;
                    }
                }
            }
            else if (Rect == "WeekMsgRect")
            {
                toStyleAndPlacement.WeekdayMsgRect = TheRect;
            }
            else if (Rect == "DateMsgRect")
            {
                toStyleAndPlacement.DateMsgRect = TheRect;
            }
            else if (Rect == "TimeMsgRect")
            {
                toStyleAndPlacement.TimeMsgRect = TheRect;
            }
            else if (Rect == "TemperatureMsgRect")
            {
                toStyleAndPlacement.TemperatureMsgRect = TheRect;
            }
            else if (Rect == "FloorMsgRect")
            {
                toStyleAndPlacement.FloorMsgRect = TheRect;
            }
            else if (Rect == "FloorDescMsgRect")
            {
                toStyleAndPlacement.FloorDescMsgRect = TheRect;
            }
            else if (Rect == "DefaultUserBkGndRect")
            {
                toStyleAndPlacement.DefaultBackgroundRect = TheRect;
            }
            else if (Rect == "CEImageRect")
            {
                toStyleAndPlacement.CeImageRect = TheRect;
            }
            else if (Rect == "CETextRect")
            {
                toStyleAndPlacement.CeTextRect = TheRect;
            }
            else if (Rect == "LogoImageRect")
            {
                toStyleAndPlacement.LogoImageRect = TheRect;
            }
            else if (Rect == "SerialNumberMsgRect")
            {
                toStyleAndPlacement.SerialNumberRect = TheRect;
            }
            else if (Rect == "CapacityMsgRect")
            {
                toStyleAndPlacement.CapacityMsgRect = TheRect;
            }
            else if (Rect == "PersonsMsgRect")
            {
                toStyleAndPlacement.PersonsMsgRect = TheRect;
            }
            else if (Rect == "JollyMsgRect")
            {
                toStyleAndPlacement.JollyMsgRect = TheRect;
            }
            else if (Rect == "BuildYearMsgRect")
            {
                toStyleAndPlacement.BuildYearMsgRect = TheRect;
            }
            else if (Rect == "BrandMsgRect")
            {
                toStyleAndPlacement.BrandMsgRect = TheRect;
            }
        }

        /// <summary>
        /// Gives each display rect on the main and emergency screens of Global.AppMainWindow a
        /// boundary rectangle. The style argument only chooses that boundary: style 0, and any
        /// value the switch does not list, both give the full display from 0,0 to
        /// Global.DISPLAY_WIDTH by Global.DISPLAY_HEIGHT. A screen whose group or DisplayRects list
        /// is null is skipped.
        /// </summary>
        public void SetRectLimits(DisplayRects.LAYOUT_STYLE Style)
        {
            // Starts as the full display, so a style with no case in the switch keeps the whole
            // screen as its limits.
            System.Drawing.Rectangle limits = new Rectangle(0, 0, Global.DISPLAY_WIDTH, Global.DISPLAY_HEIGHT);

            switch(Style)
            {
                case DisplayRects.LAYOUT_STYLE.Style0:
                    limits = new Rectangle(0, 0, Global.DISPLAY_WIDTH, Global.DISPLAY_HEIGHT);        // the TopRect Width with style 0 lets the whole screen move
                break;
            }

            if (Global.AppMainWindow.groupMainScreen != null && Global.AppMainWindow.groupMainScreen.DisplayRects != null)
            {
                // Any exception while assigning is caught and discarded, so a failure here does
                // not stop the emergency screen from being processed; items before the failing one
                // keep their new limits.
                try
                {
                    Global.AppMainWindow.groupMainScreen.DisplayRects.ForEach(obj =>
                    {
                        // On "TFT28P", only the LiftDir item on the main screen gets the
                        // device's own lift direction limits. Every other item, and the whole
                        // emergency screen, gets the general limits.
                        if (Properties.Settings.Default.Resolution == "TFT28P")
                        {
                            if (obj.ItemName == DisplayItem.LiftDir)
                            {
                                obj.Limits = Devices.TFT28.LiftDirLimits;
                            }
                            else
                            {
                                obj.Limits = limits;
                            }
                        }
                        else
                        {
                            obj.Limits = limits;
                        }
                    });
                }
                catch
                {
                }
            }

            // Checked separately from the main screen, so either screen can be absent without
            // affecting the other.
            if (Global.AppMainWindow.groupEmergencyScreen != null && Global.AppMainWindow.groupEmergencyScreen.DisplayRects != null)
            {
                try
                {
                    // The emergency screen always gets the general limits, whatever the
                    // resolution.
                    Global.AppMainWindow.groupEmergencyScreen.DisplayRects.ForEach(obj =>
                    {
                        obj.Limits = limits;
                    });
                }
                catch
                {
                }
            }
       }

        /// <summary>
        /// The font members below build fonts with GraphicsUnit.Pixel, so each size is a height in
        /// pixels, not points.
        /// </summary>
        public float DefaultDateFontSize { get { return 18; } }
        /// <summary>
        /// Returns a new Font on every read, so two reads never give the same object and each
        /// returned font belongs to the caller.
        /// </summary>
        public Font DefaultDateFont { get { return new Font("Arial", DefaultDateFontSize, FontStyle.Bold, GraphicsUnit.Pixel); } }
        /// <summary>
        /// Colour rule used by most text items: on TFT43P the screen name is never read; otherwise
        /// "emerg" in any letter case gives black and any other name gives AntiqueWhite. The name
        /// is lower-cased only on that second path, so a null name throws there but not on TFT43P.
        /// </summary>
        public Brush DefaultDateFontColor(String screenName)
        {
            // On TFT43P the date text is green for any screen.
            if (Properties.Settings.Default.Resolution == "TFT43P")
            {
                return Brushes.Green;
            }
            else
            {
                if (screenName.ToLower() == "emerg")
                {
                    return Brushes.Black;
                }
                else
                {
                    return Brushes.AntiqueWhite;
                }
            }
        }
        public TextDisplayRect.TextAlignments DefaultDateTextAlignment { get { return TextDisplayRect.TextAlignments.Left; } }

        public float DefaultWeekFontSize { get { return 10; } }
        public Font DefaultWeekFont { get { return new Font("Arial", DefaultWeekFontSize, FontStyle.Bold, GraphicsUnit.Pixel); } }
        public TextDisplayRect.TextAlignments DefaultWeekTextAlignment { get { return TextDisplayRect.TextAlignments.Left; } }
        /// <summary>
        /// Same screen rule as DefaultDateFontColor, except that TFT43P gives AntiqueWhite, so the
        /// result is AntiqueWhite everywhere except on emergency screens of other resolutions,
        /// where it is black.
        /// </summary>
        public Brush DefaultWeekFontColor(String screenName)
        {
            if (Properties.Settings.Default.Resolution == "TFT43P")
            {
                return Brushes.AntiqueWhite;
            }
            else
            {
                if (screenName.ToLower() == "emerg")
                {
                    return Brushes.Black;
                }
                else
                {
                    return Brushes.AntiqueWhite;
                }
            }
        }

        /// <summary>
        /// Same size, family and weight as the date font.
        /// </summary>
        public float DefaultTimeFontSize { get { return 18; } }
        public Font DefaultTimeFont { get { return new Font("Arial", DefaultTimeFontSize, FontStyle.Bold, GraphicsUnit.Pixel); } }
        public TextDisplayRect.TextAlignments DefaultTimeTextAlignment { get { return TextDisplayRect.TextAlignments.Left; } }
        /// <summary>
        /// Same result as DefaultDateFontColor in every case: green on TFT43P, black on "emerg"
        /// elsewhere, AntiqueWhite otherwise.
        /// </summary>
        public Brush DefaultTimeFontColor(String screenName)
        {
            if (Properties.Settings.Default.Resolution == "TFT43P")
            {
                return Brushes.Green;
            }
            else
            {
                if (screenName.ToLower() == "emerg")
                {
                    return Brushes.Black;
                }
                else
                {
                    return Brushes.AntiqueWhite;
                }
            }
        }

        public float DefaultTempFontSize { get { return 18; } }
        public Font DefaultTempFont { get { return new Font("Arial", DefaultDateFontSize, FontStyle.Bold, GraphicsUnit.Pixel); } }
        public TextDisplayRect.TextAlignments DefaultTempTextAlignment { get { return TextDisplayRect.TextAlignments.Left; } }
        /// <summary>
        /// Fixed placeholder text for the temperature item.
        /// </summary>
        public string DefaultTempText { get { return "21°C"; } }
        /// <summary>
        /// Same branches and colours as DefaultDateFontColor.
        /// </summary>
        public Brush DefaultTempFontColor(String screenName)
        {
            if (Properties.Settings.Default.Resolution == "TFT43P")
            {
                return Brushes.Green;
            }
            else
            {
                if (screenName.ToLower() == "emerg")
                {
                    return Brushes.Black;
                }
                else
                {
                    return Brushes.AntiqueWhite;
                }
            }
        }

        /// <summary>
        /// DefaultLiftStateMessageFont reads its size from here with the same screen name, so both
        /// follow the same branches: 32 on TFT43P for any screen, otherwise 60 for "emerg" and 78
        /// for other screens.
        /// </summary>
        public float DefaultLiftStateMsgFontSize(String screenName)
        {
            if (Properties.Settings.Default.Resolution == "TFT43P")
            {
                return 32;
            }
            else
            {
                if (screenName.ToLower() == "emerg")
                {
                    return 60;
                }
                else
                {
                    return 78;
                }
            }
        }

        /// <summary>
        /// Calibri on TFT43P, Arial at 60 pixels for the emergency screen on other resolutions, and
        /// Calibri at 78 pixels otherwise.
        /// </summary>
        public Font DefaultLiftStateMessageFont(String screenName)
        {
            if (Properties.Settings.Default.Resolution == "TFT43P")
            {
                return new Font("Calibri", DefaultLiftStateMsgFontSize(screenName), FontStyle.Bold, GraphicsUnit.Pixel);
            }
            else
            {
                if (screenName.ToLower() == "emerg")
                {
                    return new Font("Arial", DefaultLiftStateMsgFontSize(screenName), FontStyle.Bold, GraphicsUnit.Pixel);
                }
                else
                {
                    return new Font("Calibri", DefaultLiftStateMsgFontSize(screenName), FontStyle.Bold, GraphicsUnit.Pixel);
                }
            }
        }
        /// <summary>
        /// Black on TFT43P; red on every other resolution whichever screen is named, so there the
        /// screen name does not change the result.
        /// </summary>
        public Brush DefaultLiftStateMessageFontColor(String screenName)
        {
            if (Properties.Settings.Default.Resolution == "TFT43P")
            {
                return Brushes.Black;
            }
            else
            {
                if (screenName.ToLower() == "emerg")
                {
                    return Brushes.Red;
                }
                else
                {
                    return Brushes.Red;
                }
            }
        }
        /// <summary>
        /// Lift-state messages are centred on every resolution.
        /// </summary>
        public TextDisplayRect.TextAlignments DefaultLiftStateMessageTextAlignment { get { return TextDisplayRect.TextAlignments.Center; } }

        /// <summary>
        /// 180 pixels on TFT28P and 230 on every other resolution, including TFT43P and TFT70P.
        /// </summary>
        public float DefaultFloorFontSize
        {
            get
            {
                switch (Properties.Settings.Default.Resolution)
                {
                    case "TFT28P":
                        return 180;
                    default:
                        return 230;
                }
            }
        }
        /// <summary>
        /// Uses the same resolution switch as DefaultFloorFontSize, so Impact always comes with the
        /// 180 size.
        /// </summary>
        public Font DefaultFloorFont
        {
            get
            {
                switch (Properties.Settings.Default.Resolution)
                {
                    case "TFT28P":
                        return new Font("Impact", DefaultFloorFontSize, FontStyle.Bold, GraphicsUnit.Pixel);
                    default:
                        return new Font("Monospac821 BT", DefaultFloorFontSize, FontStyle.Bold, GraphicsUnit.Pixel);
                }
            }
        }
        public TextDisplayRect.TextAlignments DefaultFloorTextAlignment { get { return TextDisplayRect.TextAlignments.Center; } }
        /// <summary>
        /// Two-digit placeholder for the floor item.
        /// </summary>
        public string DefaultFloorText { get { return "36"; } }
        /// <summary>
        /// Only the TFT28P branch creates a new SolidBrush, opaque with RGB 237, 70, 62; the other
        /// branches return shared Brushes instances. TFT43P gives white for any screen, and TFT70P
        /// and any unlisted resolution fall through to the emergency check: black for "emerg",
        /// white otherwise.
        /// </summary>
        public Brush DefaultFloorFontColor(String screenName)
        {
            switch (Properties.Settings.Default.Resolution)
            {
                case "TFT28P":
                    return new SolidBrush(Color.FromArgb(255, 237, 70, 62));
                case "TFT43P":
                    return Brushes.White;
                case "TFT70P":
                default:
                    if (screenName.ToLower() == "emerg")
                    {
                        return Brushes.Black;
                    }
                    else
                    {
                        return Brushes.White;
                    }
            }
        }

        /// <summary>
        /// The floor description font has fixed size, colour and alignment on every resolution.
        /// </summary>
        public float DefaultFloorDescriptionFontSize { get { return 24; } }
        public Font DefaultFloorDescriptionFont { get { return new Font("Arial", DefaultFloorDescriptionFontSize, FontStyle.Bold, GraphicsUnit.Pixel); } }
        /// <summary>
        /// Blue on every resolution and screen; unlike most colour members this one takes no screen
        /// name.
        /// </summary>
        public Brush DefaultFloorDescriptionFontColor { get { return Brushes.Blue; } }
        public TextDisplayRect.TextAlignments DefaultFloorDescriptionTextAlignment { get { return TextDisplayRect.TextAlignments.Center; } }
        public string DefaultFloorDescriptionText { get { return "[DESCRIPTION]"; } }

        public float DefaultSerialNumFontSize { get { return 10; } }
        public Font DefaultSerialNumFont { get { return new Font("Book Antiqua", DefaultSerialNumFontSize, FontStyle.Regular, GraphicsUnit.Pixel); } }
        public TextDisplayRect.TextAlignments DefaultSerialNumTextAlignment { get { return TextDisplayRect.TextAlignments.Left; } }
        /// <summary>
        /// TFT43P gets only the number; other resolutions get a heading and the number on two lines
        /// separated by CR LF.
        /// </summary>
        public string DefaultSerialNumText
        {
            get
            {
                if (Properties.Settings.Default.Resolution == "TFT43P")
                {
                    return "Nr.0123456";
                }
                else
                {
                    return "SERIAL NUMBER\r\nNr.0123456";
                }
            }
        }
        /// <summary>
        /// Same branches and colours as DefaultWeekFontColor.
        /// </summary>
        public Brush DefaultSerialNumFontColor(String screenName)
        {
            if (Properties.Settings.Default.Resolution == "TFT43P")
            {
                return Brushes.AntiqueWhite;
            }
            else
            {
                if (screenName.ToLower() == "emerg")
                {
                    return Brushes.Black;
                }
                else
                {
                    return Brushes.AntiqueWhite;
                }
            }
        }

        /// <summary>
        /// 22 pixels on TFT43P, 48 elsewhere; DefaultPersonsFontSize returns the same pair.
        /// </summary>
        public float DefaultCapacityFontSize
        {
            get
            {
                if (Properties.Settings.Default.Resolution == "TFT43P")
                {
                    return 22;
                }
                else
                {
                    return 48;
                }
            }
        }
        public Font DefaultCapacityFont { get { return new Font("Impact", DefaultCapacityFontSize, FontStyle.Regular, GraphicsUnit.Pixel); } }
        /// <summary>
        /// Left-aligned on TFT43P and right-aligned on every other resolution; the persons item
        /// follows the same rule.
        /// </summary>
        public TextDisplayRect.TextAlignments DefaultCapacityTextAlignment 
        { 
            get 
            {
                if (Properties.Settings.Default.Resolution == "TFT43P")
                {
                    return TextDisplayRect.TextAlignments.Left;
                }
                else
                {
                    return TextDisplayRect.TextAlignments.Right;
                }
            } 
        }
        /// <summary>
        /// Placeholder whose wording and figure differ between TFT43P and other resolutions.
        /// </summary>
        public string DefaultCapacityText 
        {
            get
            {
                if (Properties.Settings.Default.Resolution == "TFT43P")
                {
                    return "640Kg 6 PERS.";
                }
                else
                {
                    return "630 Kg  6 Pers.";
                }
            }
        }
        /// <summary>
        /// Same branches and colours as DefaultWeekFontColor.
        /// </summary>
        public Brush DefaultCapacityFontColor(String screenName)
        {
            if (Properties.Settings.Default.Resolution == "TFT43P")
            {
                return Brushes.AntiqueWhite;
            }
            else
            {
                if (screenName.ToLower() == "emerg")
                {
                    return Brushes.Black;
                }
                else
                {
                    return Brushes.AntiqueWhite;
                }
            }
        }

        /// <summary>
        /// Same values as DefaultCapacityFontSize: 22 on TFT43P, 48 elsewhere.
        /// </summary>
        public float DefaultPersonsFontSize 
        { 
            get 
            {
                if (Properties.Settings.Default.Resolution == "TFT43P")
                {
                    return 22;
                }
                else
                {
                    return 48;
                }
            } 
        }
        public Font DefaultPersonsFont { get { return new Font("Impact", DefaultCapacityFontSize, FontStyle.Regular, GraphicsUnit.Pixel); } }
        public TextDisplayRect.TextAlignments DefaultPersonsTextAlignment 
        { 
            get 
            { 
                if (Properties.Settings.Default.Resolution == "TFT43P")
                {
                    return TextDisplayRect.TextAlignments.Left;
                }
                else
                {
                    return TextDisplayRect.TextAlignments.Right;
                }
            } 
        }
        /// <summary>
        /// Placeholder that differs from the capacity text only in the absence of the weight
        /// figure.
        /// </summary>
        public string DefaultPersonsText 
        {
            get
            {
                if (Properties.Settings.Default.Resolution == "TFT43P")
                {
                    return "6 PERS.";
                }
                else
                {
                    return "6 Pers.";
                }
            }
        }
        /// <summary>
        /// Same branches and colours as DefaultWeekFontColor.
        /// </summary>
        public Brush DefaultPersonsFontColor(String screenName)
        {
            if (Properties.Settings.Default.Resolution == "TFT43P")
            {
                return Brushes.AntiqueWhite;
            }
            else
            {
                if (screenName.ToLower() == "emerg")
                {
                    return Brushes.Black;
                }
                else
                {
                    return Brushes.AntiqueWhite;
                }
            }
        }

        /// <summary>
        /// CE message defaults: 24-pixel bold Arial, right-aligned, with a fixed placeholder text.
        /// </summary>
        public float DefaultCeMessageFontSize { get { return 24; } }
        public Font DefaultCeMessageFont { get { return new Font("Arial", DefaultCeMessageFontSize, FontStyle.Bold, GraphicsUnit.Pixel); } }
        public TextDisplayRect.TextAlignments DefaultCeMessageTextAlignment { get { return TextDisplayRect.TextAlignments.Right; } }
        public string DefaultCeMessageText { get { return "1433"; } }
        /// <summary>
        /// Same branches and colours as DefaultWeekFontColor.
        /// </summary>
        public Brush DefaultCeMessageFontColor(String screenName)
        {
            if (Properties.Settings.Default.Resolution == "TFT43P")
            {
                return Brushes.AntiqueWhite;
            }
            else
            {
                if (screenName.ToLower() == "emerg")
                {
                    return Brushes.Black;
                }
                else
                {
                    return Brushes.AntiqueWhite;
                }
            }
        }

        /// <summary>
        /// Jolly message defaults: left-aligned with a three-dot placeholder.
        /// </summary>
        public float DefaultJollyMsgFontSize { get { return 18; } }
        public Font DefaultJollyMsgFont { get { return new Font("Arial", DefaultDateFontSize, FontStyle.Bold, GraphicsUnit.Pixel); } }
        public TextDisplayRect.TextAlignments DefaultJollyMsgTextAlignment { get { return TextDisplayRect.TextAlignments.Left; } }
        public string DefaultJollyMsgText { get { return "..."; } }
        /// <summary>
        /// Green on TFT43P, like the date and time colours; black for "emerg" and AntiqueWhite
        /// otherwise on other resolutions.
        /// </summary>
        public Brush DefaultJollyMsgFontColor(String screenName)
        {
            if (Properties.Settings.Default.Resolution == "TFT43P")
            {
                return Brushes.Green;
            }
            else
            {
                if (screenName.ToLower() == "emerg")
                {
                    return Brushes.Black;
                }
                else
                {
                    return Brushes.AntiqueWhite;
                }
            }
        }

        /// <summary>
        /// Build-year and brand defaults below share 24-pixel bold Arial and right alignment.
        /// </summary>
        public float DefaultBuildYearMessageFontSize { get { return 24; } }
        public Font DefaultBuildYearMessageFont { get { return new Font("Arial", DefaultBuildYearMessageFontSize, FontStyle.Bold, GraphicsUnit.Pixel); } }
        public TextDisplayRect.TextAlignments DefaultBuildYearMessageTextAlignment { get { return TextDisplayRect.TextAlignments.Right; } }
        public string DefaultBuildYearMessageText { get { return "2014"; } }
        /// <summary>
        /// Same branches and colours as DefaultWeekFontColor.
        /// </summary>
        public Brush DefaultBuildYearMessageFontColor(String screenName)
        {
            if (Properties.Settings.Default.Resolution == "TFT43P")
            {
                return Brushes.AntiqueWhite;
            }
            else
            {
                if (screenName.ToLower() == "emerg")
                {
                    return Brushes.Black;
                }
                else
                {
                    return Brushes.AntiqueWhite;
                }
            }
        }

        public float DefaultBrandMessageFontSize { get { return 24; } }
        public Font DefaultBrandMessageFont { get { return new Font("Arial", DefaultBrandMessageFontSize, FontStyle.Bold, GraphicsUnit.Pixel); } }
        public TextDisplayRect.TextAlignments DefaultBrandMessageTextAlignment { get { return TextDisplayRect.TextAlignments.Right; } }
        public string DefaultBrandMessageText { get { return "MY-BRAND"; } }
        /// <summary>
        /// Same branches and colours as DefaultWeekFontColor.
        /// </summary>
        public Brush DefaultBrandMessageFontColor(String screenName)
        {
            if (Properties.Settings.Default.Resolution == "TFT43P")
            {
                return Brushes.AntiqueWhite;
            }
            else
            {
                if (screenName.ToLower() == "emerg")
                {
                    return Brushes.Black;
                }
                else
                {
                    return Brushes.AntiqueWhite;
                }
            }
        }

        /// <summary>
        /// Custom text uses a regular face, not bold, at 25 pixels, in the same family as the
        /// serial number.
        /// </summary>
        public float DefaultCustomMsgFontSize { get { return 25; } }
        public Font DefaultCustomMsgFont { get { return new Font("Book Antiqua", DefaultCustomMsgFontSize, FontStyle.Regular, GraphicsUnit.Pixel); } }
        public TextDisplayRect.TextAlignments DefaultCustomMsgTextAlignment { get { return TextDisplayRect.TextAlignments.Left; } }
        public string DefaultCustomMsgText { get { return "[...]"; } }
        /// <summary>
        /// Same branches and colours as DefaultWeekFontColor.
        /// </summary>
        public Brush DefaultCustomMsgFontColor(String screenName)
        {
            if (Properties.Settings.Default.Resolution == "TFT43P")
            {
                return Brushes.AntiqueWhite;
            }
            else
            {
                if (screenName.ToLower() == "emerg")
                {
                    return Brushes.Black;
                }
                else
                {
                    return Brushes.AntiqueWhite;
                }
            }
        }

        /// <summary>
        /// The path is built by plain concatenation, so Global.StartupBkImgPath must end with a
        /// directory separator; both properties name the same file.
        /// </summary>
        public string DefaultEmptyBackgroundImage { get { return string.Format(@"{0}FixedBkGnd0_800x480.bmp", Global.StartupBkImgPath); } }
        public string DefaultEmptyDefBackgroundImage { get { return string.Format(@"{0}FixedBkGnd0_800x480.bmp", Global.StartupBkImgPath); } }
    }
}
