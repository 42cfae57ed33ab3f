/*
 * Builds the editor entries for image areas on a screen. Each Add method creates a display
 * rectangle and sets its position, images, transparent colour and display limits. It then builds a
 * tree of TargetDisplayParameter rows bound to that rectangle: a True/False "Used" root whose
 * children are the coordinate and image rows. The root's ValueChanged event is forwarded to
 * m_SomeValueChanged. The root is appended to m_TargetDisplayParameters and the rectangle to
 * m_DisplayRects. For animated rectangles, the animation type, size limits and which rows exist
 * all depend on Properties.Settings.Default.Resolution.
 */
using System.Collections.Generic;
using System.Drawing.Imaging;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Interop;
using System.Windows.Media;
using System.Windows.Shapes;
using Color = System.Windows.Media.Color;
using Pen = System.Windows.Media.Pen;
using Brushes = System.Windows.Media.Brushes;
using Microsoft.Win32;
using SD = System.Drawing;
using System.Windows.Threading;

using LordaLia.Drawing.DisplayRects;

using TFTDisplayEditor_7_inches.DisplayRects.Image;



namespace TFTDisplayEditor_7_inches
{
    /// <summary>
    /// Interaction logic for ParametersGroup.xaml
    /// </summary>
    public partial class ParametersGroup : UserControl
    {
        /// <summary>
        /// Adds one static image area. The GenericImage gets IDX.Unused and index -1, and its
        /// single picture sits in image slot 0. Its editor tree is a "Used" root with two children:
        /// COORDS, which holds Left/Top/Width/Height, and an Image row. Calling this twice appends
        /// a second, independent rectangle and tree.
        /// </summary>
        public void AddImageRect(DisplayItem type, SD.Rectangle rect, string image, bool isUsed, bool transparentBkground, string fileSectionHeader, string imageDescriptor, string descKey)
        {
            GenericImage               pRect = new GenericImage(type, IDX.Unused, false, m_fileSectionPrefix, fileSectionHeader, imageDescriptor, -1, isUsed, ScreenName);
            List<TargetDisplayParameter> coords, parms;
            TargetDisplayParameter       par;


            pRect.DisplayRect            = rect;
            // Slot 0 is the slot the "Image" row further down points at, since that row is built
            // with index 0.
            pRect.set_Image(0, image);
            // Slot 0 gets the same transparent-colour string that AddAnimatedImageRect gives every
            // slot.
            pRect.set_TransparentColor(0, "[0,0,0]");
            // Limits span the whole display, from (0,0) to DISPLAY_WIDTH x DISPLAY_HEIGHT, so the
            // area can be placed anywhere on screen.
            pRect.Limits                 = new SD.Rectangle(0, 0, Global.DISPLAY_WIDTH, Global.DISPLAY_HEIGHT);
            pRect.TransparentBackground  = transparentBkground;

            // Add the coordinates
            coords  = new List<TargetDisplayParameter>(2);
            // The numbers passed to the constructors are only initial capacities, not limits. The
            // four entries here become the children of the COORDS row.
            parms   = new List<TargetDisplayParameter>(4);
            // Index -1 marks rows that are not tied to an image slot; image rows carry their slot
            // number instead.
            parms.Add(new TargetDisplayParameter(  -1, "Left",   false, false, TargetDisplayParameter.PropertyNames.Left,   TargetDisplayParameter.PropertyTypes.Text, false, pRect, null));
            parms.Add(new TargetDisplayParameter(  -1, "Top",    false, false, TargetDisplayParameter.PropertyNames.Top,    TargetDisplayParameter.PropertyTypes.Text, false, pRect, null));
            parms.Add(new TargetDisplayParameter(  -1, "Width",  false, false, TargetDisplayParameter.PropertyNames.Width,  TargetDisplayParameter.PropertyTypes.Text, false, pRect, null));
            parms.Add(new TargetDisplayParameter(  -1, "Height", false, false, TargetDisplayParameter.PropertyNames.Height, TargetDisplayParameter.PropertyTypes.Text, false, pRect, null));
            coords.Add(new TargetDisplayParameter( -1, "COORDS", false, false, TargetDisplayParameter.PropertyNames.Coordinates, TargetDisplayParameter.PropertyTypes.Text, true, pRect, parms));
            
            // Add the image
            coords.Add(new TargetDisplayParameter(      0, "Image",  false, false, TargetDisplayParameter.PropertyNames.Image, TargetDisplayParameter.PropertyTypes.DoubleClick, false, pRect, null));
            // The root row is keyed by descKey and offers True/False. It owns the coords list, so
            // COORDS and Image appear under it.
            par = new TargetDisplayParameter(  -1, descKey,      false, false, TargetDisplayParameter.PropertyNames.Used,  TargetDisplayParameter.PropertyTypes.Combo,  false, pRect, coords, null, new string[]{ "True", "False" });
            par.ParentScreen = this;
            // Any change in this tree, including its children, goes through m_SomeValueChanged so
            // the screen can react.
            par.ValueChanged += delegate(TargetDisplayParameter changedPar)
                                {
                                    m_SomeValueChanged(changedPar);
                                };
            // The parameter tree is stored before the rectangle is added to the two rectangle
            // lists.
            m_TargetDisplayParameters.Add(par);
    
            // Only static images go into m_StandardImageRects; both kinds go into m_DisplayRects.
            m_StandardImageRects.Add(pRect);
            m_DisplayRects.Add(pRect);
        }

        /// <summary>
        /// Adds an animated lift-direction or lift-state area. type must be DisplayItem.LiftDir or
        /// DisplayItem.LiftState; for any other value aRect stays null and the first property
        /// assignment throws NullReferenceException. The images array fills slots
        /// 0..images.Length-1. framesUp and framesDown decide how many frame rows are built, and
        /// frameKeys, when given, must hold at least framesUp keys.
        /// </summary>
        public void AddAnimatedImageRect(DisplayItem type, int index, SD.Rectangle rect, short maxIdx, int framesUp, int framesDown, int otherImages, int animationSpeed, string[] images, bool isUsed, bool transparentBkground, string fileSectionHeader, string imageDescriptor, string descKey, string friendlyName, TargetDisplayFieldsGroup parentFieldsGroup, string[] frameKeys = null)
        {
            AnimatedImageDisplayRect      aRect = null;
            List<TargetDisplayParameter>  coords, parms, subFields;
            TargetDisplayParameter.ValueChangedDelegate del;
            TargetDisplayParameter        par;
            short                         i;
                                                     

            // Are we for a lift direction?
            if (type == DisplayItem.LiftDir)
            {
                // A lift direction is always created with DisplayItem.LiftDir and
                // IDX.LiftUpDownArrow_Used, and it takes no index.
                aRect = new LiftDir(DisplayItem.LiftDir, m_fileSectionPrefix, IDX.LiftUpDownArrow_Used, false, isUsed, ScreenName);
            }
            else if (type == DisplayItem.LiftState)
            {
                // A lift state is given the caller's index, so several of them can coexist.
                aRect = new LiftState(type, m_fileSectionPrefix, IDX.LiftState_Used, false, index, isUsed, ScreenName);
            }
    
            aRect.DisplayRect = rect;
            // Selectable image indices run from 0 to maxIdx. SetFramesCount receives the up, down
            // and other image counts separately.
            aRect.MinIdx     = 0;
            aRect.MaxIdx     = maxIdx;
            aRect.SetFramesCount(framesUp, framesDown, otherImages);
            aRect.AnimationSpeed                                          = animationSpeed;
            aRect.AnimationDirection                                      = AnimatedImageDisplayRect.LiftAnimationDirection.Up;
            // Animation type by resolution: TFT70P uses Frames. TFT28P uses Fluid for LiftDir and
            // None otherwise. TFT43P uses Frames for LiftDir and None otherwise. Any other setting
            // uses Frames.
            switch (Properties.Settings.Default.Resolution)
            {
                case "TFT70P":
                    aRect.AnimationType                                   = AnimatedImageDisplayRect.AnimationTypes.Frames;
                    break;

                case "TFT28P":
                    if (type == DisplayItem.LiftDir)
                    {
                        aRect.AnimationType                               = AnimatedImageDisplayRect.AnimationTypes.Fluid;
                    }
                    else
                    {
                        aRect.AnimationType                               = AnimatedImageDisplayRect.AnimationTypes.None;
                    }
                    break;

                case "TFT43P":
                    if (type == DisplayItem.LiftDir)
                    {
                        aRect.AnimationType                               = AnimatedImageDisplayRect.AnimationTypes.Frames;
                    }
                    else
                    {
                        aRect.AnimationType                               = AnimatedImageDisplayRect.AnimationTypes.None;
                    }
                    break;

                default:
                    aRect.AnimationType                                   = AnimatedImageDisplayRect.AnimationTypes.Frames;
                    break;
            }
                                                                          
            // Every entry of images is loaded into the slot with the same index, with the same
            // transparent colour; for example, three paths fill slots 0, 1 and 2.
            for (i = 0; i < images.Length; i++)
            {
                aRect.set_TransparentColor(i, "[0,0,0]");
                aRect.set_Image(i, images[i]);
            }
            // Starts on slot 0, so the first image in the array is the one shown at first.
            aRect.SelectedImage = 0;

            // Full-display limits are set here. For LiftDir on TFT28P they are overwritten later
            // with Devices.TFT28.LiftDirLimits, so this assignment must stay before that one.
            aRect.Limits = new SD.Rectangle(0, 0, Global.DISPLAY_WIDTH, Global.DISPLAY_HEIGHT);
            aRect.TransparentBackground = transparentBkground;
            
            // Without a friendlyName, the rectangle keeps whatever FriendlyName its class already
            // gives it.
            if (friendlyName != null)
            {
                aRect.FriendlyName          = friendlyName;
            }

            // m_LiftDir holds only the most recent lift direction, while m_LiftStates collects
            // every lift state added.
            if (type == DisplayItem.LiftDir)
            {
                m_LiftDir = aRect as LiftDir;
            }
            else if (type == DisplayItem.LiftState)
            {
                m_LiftStates.Add(aRect as LiftState);
            }

            // Add the coordinates
            coords = new List<TargetDisplayParameter>(4);
            parms  = new List<TargetDisplayParameter>(4);
            parms.Add(new TargetDisplayParameter( -1, "Left",   false, false, TargetDisplayParameter.PropertyNames.Left,   TargetDisplayParameter.PropertyTypes.Text, false, aRect, null));
            parms.Add(new TargetDisplayParameter( -1, "Top",    false, false, TargetDisplayParameter.PropertyNames.Top,    TargetDisplayParameter.PropertyTypes.Text, false, aRect, null));
            parms.Add(new TargetDisplayParameter( -1, "Width",  false, false, TargetDisplayParameter.PropertyNames.Width,  TargetDisplayParameter.PropertyTypes.Text, false, aRect, null));
            parms.Add(new TargetDisplayParameter( -1, "Height", false, false, TargetDisplayParameter.PropertyNames.Height, TargetDisplayParameter.PropertyTypes.Text, false, aRect, null));
            coords.Add(new TargetDisplayParameter(-1, "COORDS", false, false, TargetDisplayParameter.PropertyNames.Coordinates, TargetDisplayParameter.PropertyTypes.Text, true, aRect, parms));
            
            // Add extra fields

            if (type == DisplayItem.LiftDir)
            {
                // For LiftDir, TFT43P and unlisted resolutions get a Fissa/Frames mode combo.
                // TFT28P instead gets device-specific limits, a 220x300 maximum size and a
                // three-choice Fissa/Fluida/Lampeggiante combo.
                switch (Properties.Settings.Default.Resolution)
                {
                    case "TFT43P":
                        coords.Add(new TargetDisplayParameter(-1, "AnimationMode", false, false, TargetDisplayParameter.PropertyNames.AnimationMode, TargetDisplayParameter.PropertyTypes.Combo, false, aRect, null, null, new string[] {"Fissa", "Frames"}));
                        break;

                    case "TFT28P":
                        aRect.Limits  = Devices.TFT28.LiftDirLimits;
                        aRect.MaxSize = new System.Drawing.Size(220, 300);
                        coords.Add(new TargetDisplayParameter(-1, "AnimationMode", false, false, TargetDisplayParameter.PropertyNames.AnimationMode, TargetDisplayParameter.PropertyTypes.Combo, false, aRect, null, null, new string[] { "Fissa", "Fluida", "Lampeggiante" }));
                        break;

                    default:
                        coords.Add(new TargetDisplayParameter(-1, "AnimationMode", false, false, TargetDisplayParameter.PropertyNames.AnimationMode, TargetDisplayParameter.PropertyTypes.Combo, false, aRect, null, null, new string[] { "Fissa", "Frames" }));
                        break;
                }
            }
            else
            {
                // For lift states, TFT28P only caps the size at 120x120 and adds no mode row.
                // TFT70P adds a Fissa/Frames combo, and other resolutions add nothing here.
                switch (Properties.Settings.Default.Resolution)
                {
                    case "TFT28P":
                        aRect.MaxSize = new System.Drawing.Size(120, 120);
                        break;

                    case "TFT70P":
                        coords.Add(new TargetDisplayParameter(-1, "AnimationMode", false, false, TargetDisplayParameter.PropertyNames.AnimationMode, TargetDisplayParameter.PropertyTypes.Combo, false, aRect, null, null, new string[] { "Fissa", "Frames" }));
                        break;
                    
                    default:
                        break;
                }
            }
            // The speed row exists only on TFT70P. Its option strings start with the
            // "{ValidRange:}" marker followed by 200, 5000 and 1.
            if (Properties.Settings.Default.Resolution == "TFT70P")
            {
                coords.Add(new TargetDisplayParameter(-1, "AnimationSpeed", false, false, TargetDisplayParameter.PropertyNames.AnimationSpeed, TargetDisplayParameter.PropertyTypes.Text, false, aRect, null, null, new string[] { "{ValidRange:}", "200", "5000", "1" }));
            }
            
            // Add the other entries
            subFields = new List<TargetDisplayParameter>(framesUp);
            // Builds one Image row per up frame, numbered from 0; framesUp = 3 gives rows 0, 1 and
            // 2. Without frameKeys the rows have empty keys and true as the fourth argument. With
            // frameKeys they take frameKeys[fi] as key and false there.
            if (frameKeys == null)
            {
                for (int fi = 0; fi < framesUp; fi++)
                {
                    subFields.Add(new TargetDisplayParameter(fi, "", false, true, TargetDisplayParameter.PropertyNames.Image, TargetDisplayParameter.PropertyTypes.DoubleClick, false, aRect, null));
                }
            }
            else
            {
                for (int fi = 0; fi < framesUp; fi++)
                {
                    subFields.Add(new TargetDisplayParameter(fi, frameKeys[fi], false, false, TargetDisplayParameter.PropertyNames.Image, TargetDisplayParameter.PropertyTypes.DoubleClick, false, aRect, null));
                }
            }

            if (type == DisplayItem.LiftDir)
            {
                #region Lift Up/Down Arrow
                // The defaults (true, 3) apply to unlisted resolutions. TFT28P drops to one static
                // image, which produces only the "UpDown" row below. TFT70P keeps three images but
                // passes false for the rows that use show3imgs.
                bool show3imgs = true;
                int  imCnt     = 3;
                switch (Properties.Settings.Default.Resolution)
                {
                    case "TFT70P":
                        show3imgs = false;
                        imCnt     = 3;
                        break;

                    case "TFT28P":
                        show3imgs = true;
                        imCnt     = 1;
                        break;

                    case "TFT43P":
                        show3imgs = true;
                        imCnt     = 3;
                        break;

                    default:
                        break;
                }

                
                // Add the extra fields
                coords.Add(new TargetDisplayParameter(          -1,  "LiftUpArrow.Frames",        false, false, TargetDisplayParameter.PropertyNames.NumFramesUp, TargetDisplayParameter.PropertyTypes.Text, show3imgs, aRect, subFields, false, null, new ParameterFontStyle(Global.GridSpecialRowForeBrush, FontWeights.Bold), new string[]{"{ValidRange:}", "1", "16", "1"}));

                // Calculate the number of frames we have
                subFields = new List<TargetDisplayParameter>(framesDown);
                // The up-frame list was already handed to the "LiftUpArrow.Frames" row, so a fresh
                // list is built for the down frames. Its indices also start at 0.
                for (int fi = 0; fi < framesDown; fi++)
                {
                    subFields.Add(new TargetDisplayParameter(      fi,  "",                          false, true,  TargetDisplayParameter.PropertyNames.Image, TargetDisplayParameter.PropertyTypes.DoubleClick, false, aRect, null));
                }
                coords.Add(new TargetDisplayParameter(              -1,  "LiftDownArrow.Frames",      false, false, TargetDisplayParameter.PropertyNames.NumFramesDown, TargetDisplayParameter.PropertyTypes.Text, show3imgs, aRect, subFields, false, null, new ParameterFontStyle(Global.GridSpecialRowForeBrush, FontWeights.Bold), new string[]{"{ValidRange:}", "1", "16", "1"}));


                // Calcuate the subfields
                subFields = new List<TargetDisplayParameter>(imCnt);
                // Static image rows use slots 0, 1 and 2. "Up" and "Down" exist only when imCnt is
                // above 1.
                subFields.Add(new TargetDisplayParameter(       0, "UpDown",                         false, false, TargetDisplayParameter.PropertyNames.Image, TargetDisplayParameter.PropertyTypes.DoubleClick, false, aRect, null));
                if (imCnt > 1)
                {
                    subFields.Add(new TargetDisplayParameter(   1, "Up",                             false, false, TargetDisplayParameter.PropertyNames.Image, TargetDisplayParameter.PropertyTypes.DoubleClick, false, aRect, null));
                    subFields.Add(new TargetDisplayParameter(   2, "Down",                           false, false, TargetDisplayParameter.PropertyNames.Image, TargetDisplayParameter.PropertyTypes.DoubleClick, false, aRect, null));
                }
                // The static-images row always gets true as its seventh argument, whatever the
                // resolution.
                coords.Add(new TargetDisplayParameter(         -1,  "LiftArrow.Images",             false, false, TargetDisplayParameter.PropertyNames.NumStaticImages, TargetDisplayParameter.PropertyTypes.Text, true, aRect, subFields, false, null,  new ParameterFontStyle(Global.GridSpecialRowForeBrush, FontWeights.Bold), new string[]{"{ValidRange:}", "1", "16", "1"}));

                // The LiftDir root passes true as its seventh argument only on TFT43P, and it has
                // no parent fields group.
                par = new TargetDisplayParameter(               -1,  descKey,                     false, false, TargetDisplayParameter.PropertyNames.Used,  TargetDisplayParameter.PropertyTypes.Combo,  (Properties.Settings.Default.Resolution == "TFT43P")?true:false, aRect, coords, null, new string[]{ "True", "False" });
                // Changes anywhere in this tree reach m_SomeValueChanged, as they do for static
                // images.
                par.ValueChanged += (del = delegate(TargetDisplayParameter changedPar)
                                     {
                                         m_SomeValueChanged(changedPar);
                                     });
                m_TargetDisplayParameters.Add(par);
                #endregion
            }
            else
            {
                #region Non-Lift Up/Down Arrow
                // For lift states, the single "Frames" row owns the up-frame rows. It passes false
                // as its seventh argument on TFT70P and true on other resolutions.
                coords.Add(new TargetDisplayParameter(-1, "Frames", false, false, TargetDisplayParameter.PropertyNames.NumFramesUp, TargetDisplayParameter.PropertyTypes.Text, (Properties.Settings.Default.Resolution == "TFT70P")?false:true, aRect, subFields, false, null, new ParameterFontStyle(Global.GridSpecialRowForeBrush, FontWeights.Bold), new string[]{"{ValidRange:}", "1", "16", "1"}));
                // The lift-state root carries the caller's index and parentFieldsGroup. Its fourth
                // argument is true only on TFT70P.
                par = new TargetDisplayParameter(                    index, descKey,   false, (Properties.Settings.Default.Resolution == "TFT70P")?true:false,  TargetDisplayParameter.PropertyNames.Used,      TargetDisplayParameter.PropertyTypes.Combo, false,  aRect, coords, parentFieldsGroup, new string[]{ "True", "False" });
                par.ParentScreen = this;
                par.ValueChanged += (del = delegate(TargetDisplayParameter changedPar)
                                     {
                                         m_SomeValueChanged(changedPar);
                                     });
                m_TargetDisplayParameters.Add(par);
                #endregion
            }
            // The rectangle is added to m_DisplayRects only after its parameter tree is complete
            // and stored.
            m_DisplayRects.Add(aRect);
        }
    }
}
