/*
 * Lets the user add custom image, animation and text fields to one editor screen, and builds for
 * each field its display rectangle and the tree of parameter rows that edit it. Each public AddNew
 * method counts the fields of its kind, refuses an eleventh with a message, picks a free index
 * from 0 to 9 and hands it to the matching Create method. That method sets up the rect from the
 * current rotation's defaults, enters it in m_DisplayRects and in its per-kind list, builds the
 * parameter tree and registers it through AddCustomParameter. EndAddingCustomRect then runs the
 * change handler, closes the add menu, redraws and records the addition for undo. AddCustomRect
 * enters an already built parameter and its rect into the same lists.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using System.Windows.Media;
using LordaLia.Drawing.DisplayRects;
using System.Windows.Threading;
using System.Linq;

namespace TFTDisplayEditor_7_inches
{ 
  public partial class ParametersGroup : UserControl
  {
        #region Custom Fields

        /// <summary>
        /// Adds a custom image field at the user's request, starting it with a placeholder picture
        /// in its only image slot.
        /// </summary>
        public void AddNewCustomImageRect()
        {
            // The count of existing image rects serves as both the limit check and the suffix of
            // the new field's section and ID names. With 3 image rects on the screen, the new one
            // gets "CustomImage3" and "Custom_Image3" and index 3, and the fourth call after that
            // is refused. If a remaining field holds that index after a removal, the next free
            // one is taken, counting on from 9 to 0.
            int currentCount = m_DisplayRects.Count(obj => obj.ItemName == DisplayItem.JollyImage);
            // Counts 0 to 9 go on, so this path adds no image field once ten are on the screen;
            // animations and texts each have their own ten.
            if (currentCount >= 10)
            {
                MessageBox.Show(
                                Global.Strings("MAX_CUSTOM_FIELDS_EXCEEDED"),
                                Global.AppTitle,
                                MessageBoxButton.OK,
                                MessageBoxImage.Asterisk);

                // Nothing has been created or added yet, so returning here leaves the screen
                // unchanged.
                return;
            }

            // Range(currentCount, 10) taken mod 10 visits each index 0 to 9 once, starting at the
            // count. With fields 0 and 2 left after field 1 was removed, the count is 2, index 2
            // is taken and 3 is free, so 3 is chosen rather than 1. The count comes from
            // m_DisplayRects but the free test runs on m_CustomImageRects; First throws
            // InvalidOperationException only if all ten indices are held there.
            TargetDisplayParameter r = CreateCustomImageRect(Enumerable.Range(currentCount, 10).Select(i => i % 10).First(i => m_CustomImageRects.All(obj => obj.Index != i)));
            ((TFTDisplayEditor_7_inches.DisplayRects.Image.GenericImage)r.RelatedDisplayRect).set_Image(0, $"{Global.StartupLogosImgPath}{"vietato.png"}");
            // The flag is set before EndAddingCustomRect, so it is already in place when
            // m_SomeValueChanged and the undo backup receive r.
            r.IsJustAdded = true;
            EndAddingCustomRect(r);
        }

        /// <summary>
        /// Makes a custom image field with the given index and puts it on this screen: for a field
        /// the user adds, and for one read from a project, whose section carries the index.
        /// </summary>
        private TargetDisplayParameter CreateCustomImageRect(int index)
        {
            // The section name and ID are built from index, which is also passed as the rect's own
            // index: for index 5 they end in "CustomImage5]" and "Custom_Image5".
            TFTDisplayEditor_7_inches.DisplayRects.Image.GenericImage rect = new TFTDisplayEditor_7_inches.DisplayRects.Image.GenericImage(
                                                            DisplayItem.JollyImage,
                                                            IDX.Unused,
                                                            false,
                                                            m_fileSectionPrefix,
                                                            $"[RGB565.{m_fileSectionPrefix}CustomImage{index}]",
                                                            $"ID_{m_fileSectionPrefix}Custom_Image{index}",
                                                            index,
                                                            true,
                                                            ScreenName);
            
            // 90 and 270 degrees take the 90-degree defaults group; 0, 180 and any other rotation
            // keep the 0-degree group.
            DefaultValuesClass.DefaultValuesGroup dv = Global.DefaultValues.Def0DegStyle0Values;

            if (Global.CurrentDisplayRotation == StandardRotations._90deg || Global.CurrentDisplayRotation == StandardRotations._270deg)
            {
                dv = Global.DefaultValues.Def90DegStyle0Values;
            }

            // DisplayRect gets its own System.Drawing.Rectangle value built from the group's
            // CustomImageRect, so later moves of the field leave the defaults group untouched.
            rect.DisplayRect = new System.Drawing.Rectangle(dv.CustomImageRect.X, dv.CustomImageRect.Y, dv.CustomImageRect.Width, dv.CustomImageRect.Height);
            // Minimum and maximum index are both 0, giving the field a single image slot numbered
            // 0.
            rect.MinIdx = 0;
            rect.MaxIdx = 0;
            // The colour is given as an "[R,G,B]" string for slot 0, here black.
            rect.set_TransparentColor(0, "[0,0,0]");
            // The display name uses rect.Index, which the constructor receives as index, so
            // it reads as "<localised label> 0", "<localised label> 1" and so on.
            rect.FriendlyName = $"{Global.Strings("CUSTOM_IMAGE")} {rect.Index}";
            rect.SelectedImage = 0;
            // The field may be placed anywhere on the display, from the origin to DISPLAY_WIDTH by
            // DISPLAY_HEIGHT.
            rect.Limits = new System.Drawing.Rectangle(0, 0, Global.DISPLAY_WIDTH, Global.DISPLAY_HEIGHT);

            // Only the "TFT70P" resolution setting switches the image to StretchAll; any other
            // setting keeps the mode the constructor gave.
            if (Properties.Settings.Default.Resolution == "TFT70P")
            {
                rect.ImageAutoSizeMode = LordaLia.Drawing.DisplayRects.ImageDisplayRect.ImageResizeModes.StretchAll;
            }

            // Both default rects are stored whatever the current rotation: slot 0 from the
            // 0-degree group and slot 1 from the 90-degree group, while DisplayRect above took
            // only the current one.
            rect.set_DefaultRect(0, new System.Drawing.Rectangle(Global.DefaultValues.Def0DegStyle0Values.CustomImageRect.X, Global.DefaultValues.Def0DegStyle0Values.CustomImageRect.Y, Global.DefaultValues.Def0DegStyle0Values.CustomImageRect.Width, Global.DefaultValues.Def0DegStyle0Values.CustomImageRect.Height));
            rect.set_DefaultRect(1, new System.Drawing.Rectangle(Global.DefaultValues.Def90DegStyle0Values.CustomImageRect.X, Global.DefaultValues.Def90DegStyle0Values.CustomImageRect.Y, Global.DefaultValues.Def90DegStyle0Values.CustomImageRect.Width, Global.DefaultValues.Def90DegStyle0Values.CustomImageRect.Height));

            // The rect must be in both lists before the next AddNew call, which counts
            // m_DisplayRects and tests free indices against m_CustomImageRects.
            m_CustomImageRects.Add(rect);
            m_DisplayRects.Add(rect);

            // The tree has a top-level row with two children, COORDS and Image, and COORDS holds
            // the Left, Top, Width and Height rows; every row points at the same rect.
            List<TargetDisplayParameter> childDisplayParameters = new List<TargetDisplayParameter>(2);
            List<TargetDisplayParameter> coordsDisplayParameters = new List<TargetDisplayParameter>(4);
            coordsDisplayParameters.Add(new TargetDisplayParameter(-1, "Left", false, false, TargetDisplayParameter.PropertyNames.Left, TargetDisplayParameter.PropertyTypes.Text, false, rect, null));
            coordsDisplayParameters.Add(new TargetDisplayParameter(-1, "Top", false, false, TargetDisplayParameter.PropertyNames.Top, TargetDisplayParameter.PropertyTypes.Text, false, rect, null));
            coordsDisplayParameters.Add(new TargetDisplayParameter(-1, "Width", false, false, TargetDisplayParameter.PropertyNames.Width, TargetDisplayParameter.PropertyTypes.Text, false, rect, null));
            coordsDisplayParameters.Add(new TargetDisplayParameter(-1, "Height", false, false, TargetDisplayParameter.PropertyNames.Height, TargetDisplayParameter.PropertyTypes.Text, false, rect, null));

            // COORDS carries the four coordinate rows as its children and is the only row of this
            // tree with the seventh argument true.
            childDisplayParameters.Add(new TargetDisplayParameter(-1, "COORDS", false, false, TargetDisplayParameter.PropertyNames.Coordinates, TargetDisplayParameter.PropertyTypes.Text, true, rect, coordsDisplayParameters));
            // The Image row uses 0, the same number as the single image slot, and opens with a
            // double click.
            childDisplayParameters.Add(new TargetDisplayParameter(0, "Image", false, false, TargetDisplayParameter.PropertyNames.Image, TargetDisplayParameter.PropertyTypes.DoubleClick, false, rect, null));

            // The top-level row takes the field's index and the "CUSTOM_IMAGE" label key, edits
            // the Used property as a True/False combo and owns the two child rows.
            TargetDisplayParameter r = new TargetDisplayParameter(rect.Index, "CUSTOM_IMAGE", false, true, TargetDisplayParameter.PropertyNames.Used, TargetDisplayParameter.PropertyTypes.Combo, false, rect, childDisplayParameters, true, null, new string[] { "True", "False" });
            // The parameter is registered before it is returned, so callers receive one already
            // listed in m_TargetDisplayParameters and bound to this screen.
            AddCustomParameter(r);
            return r;
        }

        /// <summary>
        /// Registers the top-level parameter of a custom field on this screen.
        /// </summary>
        private void AddCustomParameter(TargetDisplayParameter r)
        {
            // Any later edit to this parameter runs the same m_SomeValueChanged handling that is
            // applied straight after the field is created.
            r.ValueChanged += (par) => { m_SomeValueChanged(par); };

            // Listing it here puts the parameter among the rows this screen owns.
            m_TargetDisplayParameters.Add(r);

            // Points the parameter back at the screen that now holds it.
            r.ParentScreen = this;
        }

        /// <summary>
        /// Ends the adding of a custom field by the user: the field is shown, the add menu closed
        /// and the addition recorded for undo.
        /// </summary>
        private void EndAddingCustomRect(TargetDisplayParameter r)
        {
            // m_SomeValueChanged runs once by hand because the ValueChanged hook only fires on
            // later changes.
            m_SomeValueChanged(r);

            // Closes the parent window's add menu once a field has been added.
            m_Parent.btnAddRect.IsOpen = false;
            // Selection is cleared before the redraw, so no field is shown as selected.
            m_SelectedRect = null;
            DrawDisplay();

            // The undo entry is recorded last, after the new field is drawn, with r and the
            // "{ADDED}" marker.
            Global.AppMainWindow.UndoRedoBackupAction(r, "{ADDED}");
        }

        /// <summary>
        /// Adds a custom animation field at the user's request, starting it with one placeholder
        /// frame.
        /// </summary>
        public void AddNewCustomAnimatedImageRect()
        {
            // The animation limit and its naming suffix count only AnimatedImageRect items on this
            // screen; a suffix still held after a removal gives way to the next free one.
            int currentCount = m_DisplayRects.Count(obj => obj.ItemName == DisplayItem.JollyAnimation);
            // The same limit of ten applies, counted only over animation fields.
            if (currentCount >= 10)
            {
                MessageBox.Show(
                                Global.Strings("MAX_CUSTOM_FIELDS_EXCEEDED"),
                                Global.AppTitle,
                                MessageBoxButton.OK,
                                MessageBoxImage.Asterisk);

                return;
            }

            // The index is picked as for images but tested against m_CustomAnimationRects: with
            // animations 0 to 3 present, the count is 4 and index 4 is free, so 4 is chosen.
            TargetDisplayParameter r = CreateCustomAnimatedImageRect(Enumerable.Range(currentCount, 10).Select(i => i % 10).First(i => m_CustomAnimationRects.All(obj => obj.Index != i)));
            // Each new animation starts from a single placeholder frame, which matches the lower
            // bound of the 1..16 "Frames" range of its Frames row.
            ((TFTDisplayEditor_7_inches.DisplayRects.Image.GenericAnimation)r.RelatedDisplayRect).set_Image(0, $"{Global.StartupStateImgPath}{"alarm.png"}");
            r.IsJustAdded = true;
            EndAddingCustomRect(r);
        }

        /// <summary>
        /// Makes a custom animation field with the given index and puts it on this screen.
        /// </summary>
        private TargetDisplayParameter CreateCustomAnimatedImageRect(int index)
        {
            // The section-name argument is empty here, unlike the image and text fields, which get
            // "[RGB565.<prefix>Custom...<n>]" names built from the same index.
            TFTDisplayEditor_7_inches.DisplayRects.Image.GenericAnimation rect = new TFTDisplayEditor_7_inches.DisplayRects.Image.GenericAnimation(
                                                                DisplayItem.JollyAnimation,
                                                                IDX.Unused,
                                                                false,
                                                                m_fileSectionPrefix,
                                                                "",
                                                                index,
                                                                true,
                                                                ScreenName);
            // Rotation picks the defaults group as for images: 90 and 270 degrees take the
            // 90-degree group.
            DefaultValuesClass.DefaultValuesGroup dv = Global.DefaultValues.Def0DegStyle0Values;

            if (Global.CurrentDisplayRotation == StandardRotations._90deg || Global.CurrentDisplayRotation == StandardRotations._270deg)
            {
                dv = Global.DefaultValues.Def90DegStyle0Values;
            }

            // The starting position and size come from the chosen group's CustomAnimationRect.
            rect.DisplayRect = new System.Drawing.Rectangle(dv.CustomAnimationRect.X, dv.CustomAnimationRect.Y, dv.CustomAnimationRect.Width, dv.CustomAnimationRect.Height);
            rect.MinIdx = 0;
            // The index range here runs from 0 to 1, where the image field uses 0 to 0.
            rect.MaxIdx = 1;
            // 200 is the lowest value of the AnimationSpeed row's range 200 to 5000, so the
            // starting speed lies inside it.
            rect.AnimationSpeed = 200;
            // Frames matches the "Frames" option of the AnimationMode combo built below.
            rect.AnimationType = TFTDisplayEditor_7_inches.DisplayRects.Image.AnimatedImageDisplayRect.AnimationTypes.Frames;
            rect.SetFramesCount(1, 0, 0);
            rect.set_TransparentColor(0, "[0,0,0]");
            rect.FriendlyName = $"{Global.Strings("CUSTOM_ANIMATION")} {rect.Index}";
            rect.SelectedImage = 0;
            rect.Limits = new System.Drawing.Rectangle(0, 0, Global.DISPLAY_WIDTH, Global.DISPLAY_HEIGHT);

            if (Properties.Settings.Default.Resolution == "TFT70P")
            {
                rect.ImageAutoSizeMode = LordaLia.Drawing.DisplayRects.ImageDisplayRect.ImageResizeModes.StretchAll;
            }

            rect.set_DefaultRect(0, new System.Drawing.Rectangle(Global.DefaultValues.Def0DegStyle0Values.CustomAnimationRect.X, Global.DefaultValues.Def0DegStyle0Values.CustomAnimationRect.Y, Global.DefaultValues.Def0DegStyle0Values.CustomAnimationRect.Width, Global.DefaultValues.Def0DegStyle0Values.CustomAnimationRect.Height));
            rect.set_DefaultRect(1, new System.Drawing.Rectangle(Global.DefaultValues.Def90DegStyle0Values.CustomAnimationRect.X, Global.DefaultValues.Def90DegStyle0Values.CustomAnimationRect.Y, Global.DefaultValues.Def90DegStyle0Values.CustomAnimationRect.Width, Global.DefaultValues.Def90DegStyle0Values.CustomAnimationRect.Height));

            // The rect goes into both lists before the tree is built, as the next AddNew call
            // counts and tests them.
            m_CustomAnimationRects.Add(rect);
            m_DisplayRects.Add(rect);

            // The tree has COORDS, AnimationMode, AnimationSpeed and Frames as children; Frames
            // holds one unnamed image row for frame slot 0.
            List<TargetDisplayParameter> childDisplayParameters = new List<TargetDisplayParameter>(4);
            List<TargetDisplayParameter> coordsDisplayParameters = new List<TargetDisplayParameter>(4);
            coordsDisplayParameters.Add(new TargetDisplayParameter(-1, "Left", false, false, TargetDisplayParameter.PropertyNames.Left, TargetDisplayParameter.PropertyTypes.Text, false, rect, null));
            coordsDisplayParameters.Add(new TargetDisplayParameter(-1, "Top", false, false, TargetDisplayParameter.PropertyNames.Top, TargetDisplayParameter.PropertyTypes.Text, false, rect, null));
            coordsDisplayParameters.Add(new TargetDisplayParameter(-1, "Width", false, false, TargetDisplayParameter.PropertyNames.Width, TargetDisplayParameter.PropertyTypes.Text, false, rect, null));
            coordsDisplayParameters.Add(new TargetDisplayParameter(-1, "Height", false, false, TargetDisplayParameter.PropertyNames.Height, TargetDisplayParameter.PropertyTypes.Text, false, rect, null));

            childDisplayParameters.Add(new TargetDisplayParameter(-1, "COORDS", false, false, TargetDisplayParameter.PropertyNames.Coordinates, TargetDisplayParameter.PropertyTypes.Text, true, rect, coordsDisplayParameters));
            childDisplayParameters.Add(new TargetDisplayParameter(-1, "AnimationMode", false, false, TargetDisplayParameter.PropertyNames.AnimationMode, TargetDisplayParameter.PropertyTypes.Combo, false, rect, null, null, new string[] { "None", "Frames" }));
            // The options array carries the "{ValidRange:}" marker followed by 200, 5000 and 1.
            childDisplayParameters.Add(new TargetDisplayParameter(-1, "AnimationSpeed", false, false, TargetDisplayParameter.PropertyNames.AnimationSpeed, TargetDisplayParameter.PropertyTypes.Text, false, rect, null, null, new string[] { "{ValidRange:}", "200", "5000", "1" }));

            List<TargetDisplayParameter> framesDisplayParameters = new List<TargetDisplayParameter>(1);
            // The frame image row is numbered 0, the slot given the placeholder, and has an empty
            // label.
            framesDisplayParameters.Add(new TargetDisplayParameter(0, "", false, true, TargetDisplayParameter.PropertyNames.Image, TargetDisplayParameter.PropertyTypes.DoubleClick, false, rect, null));

            // The Frames row edits NumFramesUp within 1 to 16 and holds the frame image row as its
            // child.
            childDisplayParameters.Add(new TargetDisplayParameter(-1, "Frames", false, false, TargetDisplayParameter.PropertyNames.NumFramesUp, TargetDisplayParameter.PropertyTypes.Text, false, rect, framesDisplayParameters, null, new string[] { "{ValidRange:}", "1", "16", "1" }));

            // The top-level row takes the field's index and the "CUSTOM_ANIMATION" label key, and
            // edits Used as a True/False combo.
            TargetDisplayParameter r = new TargetDisplayParameter(rect.Index, "CUSTOM_ANIMATION", false, true, TargetDisplayParameter.PropertyNames.Used, TargetDisplayParameter.PropertyTypes.Combo, false, rect, childDisplayParameters, true, null, new string[] { "True", "False" });
            AddCustomParameter(r);
            return r;
        }

        /// <summary>
        /// Adds a custom text field at the user's request; its preview text comes from defaults, so
        /// no placeholder image is set.
        /// </summary>
        public void AddNewCustomTextRect()
        {
            // The text-field limit counts every TwoStateTextRect on the screen, so text rects of
            // that kind added by other means also use up the ten slots. An index still held after a
            // removal gives way to the next free one.
            int currentCount = m_DisplayRects.Count(obj => obj.ItemName == DisplayItem.JollyMessage);
            if (currentCount >= 10)
            {
                MessageBox.Show(
                    Global.Strings("MAX_CUSTOM_FIELDS_EXCEEDED"),
                    Global.AppTitle,
                    MessageBoxButton.OK,
                    MessageBoxImage.Asterisk);

                return;
            }

            // The index is picked as for images but tested against m_CustomTextRects.
            TargetDisplayParameter r = CreateCustomTextRect(Enumerable.Range(currentCount, 10).Select(i => i % 10).First(i => m_CustomTextRects.All(obj => obj.Index != i)));
            r.IsJustAdded = true;
            EndAddingCustomRect(r);
        }

        /// <summary>
        /// Makes a custom text field with the given index and puts it on this screen.
        /// </summary>
        private TargetDisplayParameter CreateCustomTextRect(int index)
        {
            // For index 2 the section, ID and ID prefix end in "CustomMessage2]", "CustomMessage2"
            // and "CustomMsg2_"; unlike the image field, the screen prefix is passed only inside
            // these names.
            TFTDisplayEditor_7_inches.DisplayRects.Text.GenericTwoStateText rect = new TFTDisplayEditor_7_inches.DisplayRects.Text.GenericTwoStateText(
                                                                    DisplayItem.JollyMessage,
                                                                    IDX.Unused,
                                                                    false,
                                                                    $"[RGB565.{m_fileSectionPrefix}CustomMessage{index}]",
                                                                    $"ID_{m_fileSectionPrefix}CustomMessage{index}",
                                                                    $"ID_{m_fileSectionPrefix}CustomMsg{index}_",
                                                                    index,
                                                                    true,
                                                                    this.ScreenName);
            DefaultValuesClass.DefaultValuesGroup dv = Global.DefaultValues.Def0DegStyle0Values;

            if (Global.CurrentDisplayRotation == StandardRotations._90deg || Global.CurrentDisplayRotation == StandardRotations._270deg)
            {
                dv = Global.DefaultValues.Def90DegStyle0Values;
            }

            rect.DisplayRect = new System.Drawing.Rectangle(dv.CustomTextRect.X, dv.CustomTextRect.Y, dv.CustomTextRect.Width, dv.CustomTextRect.Height);
            // Font, colour and alignment come from the shared defaults; the colour depends on
            // ScreenName, and the cast throws InvalidCastException if that brush is not a
            // SolidBrush.
            rect.FontStyle = Global.DefaultValues.DefaultCustomMsgFont;
            rect.FontColor = (System.Drawing.SolidBrush)Global.DefaultValues.DefaultCustomMsgFontColor(ScreenName);
            rect.TextAlignment = Global.DefaultValues.DefaultCustomMsgTextAlignment;
            // The text field takes a single transparent colour, not one per slot as the image
            // fields do.
            rect.TransparentColor = "[0,0,0]";
            rect.MonoSpaceHeight = true;
            rect.set_DefaultRect(0, new System.Drawing.Rectangle(Global.DefaultValues.Def0DegStyle0Values.CustomTextRect.X, Global.DefaultValues.Def0DegStyle0Values.CustomTextRect.Y, Global.DefaultValues.Def0DegStyle0Values.CustomTextRect.Width, Global.DefaultValues.Def0DegStyle0Values.CustomTextRect.Height));
            rect.set_DefaultRect(1, new System.Drawing.Rectangle(Global.DefaultValues.Def90DegStyle0Values.CustomTextRect.X, Global.DefaultValues.Def90DegStyle0Values.CustomTextRect.Y, Global.DefaultValues.Def90DegStyle0Values.CustomTextRect.Width, Global.DefaultValues.Def90DegStyle0Values.CustomTextRect.Height));
            // Two-state mode starts off, yet two preview slots exist and both hold the same
            // default text.
            rect.IsTwoStateEnabled = false;
            rect.PreviewTextCount = 2;
            rect.set_PreviewText(0, Global.DefaultValues.DefaultCustomMsgText);
            rect.set_PreviewText(1, Global.DefaultValues.DefaultCustomMsgText);

            rect.FriendlyName = $"{Global.Strings("CUSTOM_TEXT")} {rect.Index}";
            // The first preview text is the one shown.
            rect.SelectedText = 0;
            rect.Limits = new System.Drawing.Rectangle(0, 0, Global.DISPLAY_WIDTH, Global.DISPLAY_HEIGHT);
            // Text is drawn without antialiasing on a transparent background.
            rect.RemoveAntialiasing = true;
            rect.TransparentBackground = true;

            m_CustomTextRects.Add(rect);
            m_DisplayRects.Add(rect);

            // The tree has COORDS, font and style rows, the TwoStateEnabled combo and two preview
            // text rows, all pointing at this rect.
            List<TargetDisplayParameter> childDisplayParameters = new List<TargetDisplayParameter>(8);
            List<TargetDisplayParameter> coordsDisplayParameters = new List<TargetDisplayParameter>(4);
            coordsDisplayParameters.Add(new TargetDisplayParameter(-1, "Left", false, false, TargetDisplayParameter.PropertyNames.Left, TargetDisplayParameter.PropertyTypes.Text, false, rect, null));
            coordsDisplayParameters.Add(new TargetDisplayParameter(-1, "Top", false, false, TargetDisplayParameter.PropertyNames.Top, TargetDisplayParameter.PropertyTypes.Text, false, rect, null));
            coordsDisplayParameters.Add(new TargetDisplayParameter(-1, "Width", false, false, TargetDisplayParameter.PropertyNames.Width, TargetDisplayParameter.PropertyTypes.Text, false, rect, null));
            coordsDisplayParameters.Add(new TargetDisplayParameter(-1, "Height", false, false, TargetDisplayParameter.PropertyNames.Height, TargetDisplayParameter.PropertyTypes.Text, false, rect, null));

            childDisplayParameters.Add(new TargetDisplayParameter(-1, "COORDS", false, false, TargetDisplayParameter.PropertyNames.Coordinates, TargetDisplayParameter.PropertyTypes.Text, true, rect, coordsDisplayParameters));
            childDisplayParameters.Add(new TargetDisplayParameter(-1, "Font", false, false, TargetDisplayParameter.PropertyNames.Font, TargetDisplayParameter.PropertyTypes.DoubleClick, false, rect, null, null, null));
            childDisplayParameters.Add(new TargetDisplayParameter(-1, "FontColor", false, false, TargetDisplayParameter.PropertyNames.FontColor, TargetDisplayParameter.PropertyTypes.DoubleClick, false, rect));
            childDisplayParameters.Add(new TargetDisplayParameter(-1, "Gradient", false, false, TargetDisplayParameter.PropertyNames.UseGradient, TargetDisplayParameter.PropertyTypes.Combo, false, rect, null, null, new string[] { "False", "True" }));
            childDisplayParameters.Add(new TargetDisplayParameter(-1, "Shadow", false, false, TargetDisplayParameter.PropertyNames.UseShadow, TargetDisplayParameter.PropertyTypes.Combo, false, rect, null, null, new string[] { "False", "True" }));
            childDisplayParameters.Add(new TargetDisplayParameter(-1, "Scrolling", false, false, TargetDisplayParameter.PropertyNames.Scrolling, TargetDisplayParameter.PropertyTypes.Combo, false, rect, null, null, new string[] { "None", "Vertical", "Horizontal" }));
            childDisplayParameters.Add(new TargetDisplayParameter(-1, "TextAlignment", false, false, TargetDisplayParameter.PropertyNames.TextAlignment, TargetDisplayParameter.PropertyTypes.Combo, false, rect, null, null, new string[] { "Left", "Center", "Right" }));

            childDisplayParameters.Add(new TargetDisplayParameter(-1, "TwoStateEnabled", false, false, TargetDisplayParameter.PropertyNames.TwoStateEnabled, TargetDisplayParameter.PropertyTypes.Combo, false, rect, null, null, new string[] { "False", "True" }));

            // The PreviewText row is numbered 0 and PreviewText2 below is numbered 1, the two
            // preview slots set above.
            childDisplayParameters.Add(new TargetDisplayParameter(0, "PreviewText", false, false, TargetDisplayParameter.PropertyNames.PreviewText, TargetDisplayParameter.PropertyTypes.TextMultiLine, false, rect));

            // IsTwoStateEnabled was set false above, so this always picks the disabled-row brush
            // at creation.
            SolidColorBrush fsEnabled = rect.IsTwoStateEnabled ? Global.GridEnabledRowForeBrush : Global.GridDisabledRowForeBrush;

            // The seventh argument follows the same flag as the brush and is true here, while
            // two-state mode is off.
            childDisplayParameters.Add(new TargetDisplayParameter(1, "PreviewText2", false, false, TargetDisplayParameter.PropertyNames.PreviewText, TargetDisplayParameter.PropertyTypes.TextMultiLine, !rect.IsTwoStateEnabled, rect, null, false, null, new ParameterFontStyle(fsEnabled, FontWeights.Normal), null));

            // The top-level row takes the field's index and the "CUSTOM_TEXT" label key, and edits
            // Used as a True/False combo.
            TargetDisplayParameter r = new TargetDisplayParameter(rect.Index, "CUSTOM_TEXT", false, true, TargetDisplayParameter.PropertyNames.Used, TargetDisplayParameter.PropertyTypes.Combo, false, rect, childDisplayParameters, true, null, new string[] { "True", "False" });
            AddCustomParameter(r);
            return r;
        }

        /// <summary>
        /// Enters an already built custom parameter and its rect into this screen's lists, with no
        /// limit check, no index choice and no undo entry.
        /// </summary>
        public void AddCustomRect(TargetDisplayParameter par)
        {
            // A null parameter skips every list change, but the selection is still cleared and the
            // screen redrawn.
            if (par != null)
            {
                m_DisplayRects.Add(par.RelatedDisplayRect);
                m_TargetDisplayParameters.Add(par);

                // ItemName decides the per-kind list; a rect of any other kind goes only into the
                // two general lists. The as casts give null when the rect is not of the named
                // class, and that null is what gets added.
                switch (par.RelatedDisplayRect.ItemName)
                {
                    case DisplayItem.JollyMessage:
                        m_CustomTextRects.Add(par.RelatedDisplayRect as TFTDisplayEditor_7_inches.DisplayRects.Text.GenericText);
                        break;
                    case DisplayItem.JollyImage:
                        m_CustomImageRects.Add(par.RelatedDisplayRect as TFTDisplayEditor_7_inches.DisplayRects.Image.GenericImage);
                        break;
                    case DisplayItem.JollyAnimation:
                        m_CustomAnimationRects.Add(par.RelatedDisplayRect as TFTDisplayEditor_7_inches.DisplayRects.Image.GenericAnimation);
                        break;
                }
            }

            // Unlike EndAddingCustomRect, this neither runs the change handler nor closes the add
            // menu; it only clears the selection and redraws.
            m_SelectedRect = null;
            DrawDisplay();
        }

        #endregion
    }
}
