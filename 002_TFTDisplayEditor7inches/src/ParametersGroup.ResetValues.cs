/*
 * Restores one editor parameter to its default value: ResetSelectedValue43 handles the 4.3-inch
 * layout and ResetSelectedValue70 the 7-inch one. Both map the display rotation to a defaults
 * slot, 1 for 90 or 270 degrees and 0 otherwise, and then branch on what the parameter is tied to.
 * An options-group parameter gets one field copied from that group's DefaultOptions for the slot.
 * A display-rectangle parameter first has its default rectangle, image path and text styling
 * gathered, and is then sent by item kind to the image, text or fixed-size reset helper.
 * _ResetRectValue resets the geometry and Used properties and reports whether it handled the
 * property.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Shapes;
using LordaLia.Drawing.DisplayRects;
using TFTDisplayEditor_7_inches.DisplayRects;
using TFTDisplayEditor_7_inches.DisplayRects.Text;
using TFTDisplayEditor_7_inches.DisplayRects.Image;

namespace TFTDisplayEditor_7_inches
{
    /// <summary>
    /// Логика дочернего окна
    /// </summary>
    public partial class ParametersGroup : UserControl
    {
        /// <summary>
        ///  Устанавливает первоначальные значения компонентов
        ///  для TFT_43
        /// </summary>
        public void ResetSelectedValue43(TargetDisplayParameter par, StandardRotations currentDisplayRotation)
        {
            // Index into the per-orientation default arrays: 1 for _90deg or _270deg, 0 for any
            // other rotation. For example, a display rotated 270 degrees reads DefaultOptions[1]
            // and get_DefaultRect(1).
            int forWichOrientation = 0;
            if (currentDisplayRotation == StandardRotations._270deg || currentDisplayRotation == StandardRotations._90deg)
                forWichOrientation = 1;


            // An options-group link takes priority, so RelatedDisplayRect is not consulted when
            // RelatedOptionsGroup is set. When both are null the method returns without changing
            // anything.
            if (par.RelatedOptionsGroup != null)
            {
                // Defaults for the chosen orientation; each case below copies exactly one field
                // from it, so the group's other fields keep their current values.
                DisplayOptions tempOptions = par.RelatedOptionsGroup.DefaultOptions[forWichOrientation];


                // PropertyName values without a case here fall out of the switch and leave the
                // group unchanged.
                switch (par.PropertyName)
                {
                    #region Обработка не соответствующего параметра
                    case TargetDisplayParameter.PropertyNames.WorkingMode:
                        // When the m_Mode field is set, its DefaultWorkingMode43 array, indexed by
                        // orientation, supplies the working mode instead of the group's own
                        // default.
                        if(m_Mode!=null)
                            par.RelatedOptionsGroup.WorkingMode = m_Mode.DefaultWorkingMode43[forWichOrientation];
                        else
                            par.RelatedOptionsGroup.WorkingMode = tempOptions.WorkingMode;
                        break;
                    case TargetDisplayParameter.PropertyNames.TargetLanguage:
                        par.RelatedOptionsGroup.TargetLanguage = tempOptions.TargetLanguage;
                        //Обновляем графическое представление категорий, т. к. смена языка может вносить свои коррективы в количество и содержание категорий
                        Global.AppMainWindow.UpdateSynthLanguageColumns();
                        break;
                    case TargetDisplayParameter.PropertyNames.TargetLanguage2:
                        par.RelatedOptionsGroup.TargetLanguage2 = tempOptions.TargetLanguage2;
                        //Обновляем графическое представление категорий, т. к. смена языка может вносить свои коррективы в количество и содержание категорий
                        Global.AppMainWindow.UpdateSynthLanguageColumns();
                        break;
                    case TargetDisplayParameter.PropertyNames.AutoTurnOff:
                        // Backlight settings sit in the nested DisplayLight object; only its
                        // seconds value is assigned, so the group keeps the same DisplayLight
                        // instance.
                        par.RelatedOptionsGroup.DisplayLight.AutoTurnOff_Seconds = tempOptions.DisplayLight.AutoTurnOff_Seconds;
                        break;
                    case TargetDisplayParameter.PropertyNames.LightLevel:
                        par.RelatedOptionsGroup.DisplayLight.Light_Level = tempOptions.DisplayLight.Light_Level;
                        break;
                    case TargetDisplayParameter.PropertyNames.GongType:
                        // Gong type and gong volume are reset independently; resetting one leaves
                        // the other as the user set it.
                        par.RelatedOptionsGroup.Gong.GongType = tempOptions.Gong.GongType;
                        break;
                    case TargetDisplayParameter.PropertyNames.GongVolume:
                        par.RelatedOptionsGroup.Gong.GongVolume = tempOptions.Gong.GongVolume;
                        break;
                    case TargetDisplayParameter.PropertyNames.SynthVolume:
                        par.RelatedOptionsGroup.SynthVolume = tempOptions.SynthVolume;
                        break;
                    case TargetDisplayParameter.PropertyNames.PhasingFloor:
                        par.RelatedOptionsGroup.PhasingFloor = tempOptions.PhasingFloor;
                        break;
                    // Unlike ResetSelectedValue70, this method restores the contact type and both
                    // screen-saver timings from the defaults.
                    case TargetDisplayParameter.PropertyNames.ContactType:
                        par.RelatedOptionsGroup.ContactType = tempOptions.ContactType;
                        break;
                    case TargetDisplayParameter.PropertyNames.ScrSaverActivationTime:
                        par.RelatedOptionsGroup.ScreenSaverActivationTime = tempOptions.ScreenSaverActivationTime;
                        break;
                    case TargetDisplayParameter.PropertyNames.ScrSaverDuration:
                        par.RelatedOptionsGroup.ScreenSaverDuration = tempOptions.ScreenSaverDuration;
                        break;
                        #endregion
                }
            }
            else if (par.RelatedDisplayRect != null)
            {
                //Будем использовать реальные координаты и размер графического примитива, в соответствии с ориентацией дисплея
                System.Drawing.Rectangle drRect = par.RelatedDisplayRect.get_DefaultRect(forWichOrientation);
                // Converts the System.Drawing default rectangle to a WPF Int32Rect with the same
                // X, Y, Width and Height, which is the form the reset helpers take.
                Int32Rect defaultValues = new Int32Rect(drRect.X, drRect.Y, drRect.Width, drRect.Height);
                // Null when the rectangle is not an image rectangle; the branches below check im
                // before asking it for default images.
                ImageDisplayRect im = par.RelatedDisplayRect as ImageDisplayRect;
                string imgPath = ""; //Тут должен быть путь к изображению по-умолчанию, если изображение обсуждается.

                // A default image is looked up by par.Index only when the parameter is itself an
                // Image property with a non-negative index. In every other case imgPath stays
                // empty unless a case below sets it.
                if (im != null && par.PropertyName == TargetDisplayParameter.PropertyNames.Image && par.Index > -1)
                {
                    // Any exception from the lookup is swallowed, leaving imgPath as the empty
                    // string.
                    try
                    {
                        imgPath = im.get_DefaultImage(forWichOrientation, par.Index);
                    }
                    catch { }
                }

                // Fallback text styling used when the rectangle is not a text rectangle: Times New
                // Roman at size 20, a red brush, left alignment, no gradient, no shadow, no
                // scrolling and empty text.
                System.Drawing.Font defaultFont = new System.Drawing.Font("Times New Roman", 20);
                System.Drawing.SolidBrush fontBrush = new System.Drawing.SolidBrush(System.Drawing.Color.Red);
                TextDisplayRect.TextAlignments textAlign = TextDisplayRect.TextAlignments.Left;
                bool UseGrad = false;
                bool WShadow = false;
                TextDisplayRect.ScrollingTypes isScrolling = TextDisplayRect.ScrollingTypes.None;
                string drText = "";
                // A text rectangle replaces each fallback with its own default for the current
                // orientation.
                TextDisplayRect tmpRect = par.RelatedDisplayRect as TextDisplayRect;
                if (tmpRect != null)
                {
                    defaultFont = tmpRect.get_DefaultFontStyle(forWichOrientation);
                    fontBrush = tmpRect.get_DefaultFontColor(forWichOrientation);
                    textAlign = tmpRect.get_DefaultTextAlignment(forWichOrientation);
                    UseGrad = tmpRect.get_DefaultUseGradient(forWichOrientation);
                    WShadow = tmpRect.get_DefaultUseShadow(forWichOrientation);
                    isScrolling = tmpRect.get_DefaultScrolling(forWichOrientation);
                    // DateMsg rectangles skip the generic preview-text lookup; the DateMessage
                    // case below sets drText itself.
                    if (!(tmpRect is DateMsg))
                    {
                        try
                        {
                            // A zero or negative par.Index selects preview entry 0. For example,
                            // Index -1 reads entry 0 and Index 3 reads entry 3. An exception
                            // leaves drText empty.
                            drText = tmpRect.get_DefaultPreviewText(forWichOrientation, par.Index > 0 ? par.Index : 0);
                        }
                        catch { }
                    }
                }

                // Dispatch by item kind. Item kinds without a case get no reset at all.
                switch (par.RelatedDisplayRect.ItemName)
                {
                    case DisplayItem.UserBackground:
                        // User backgrounds pass par.Index through to the image helper, while the
                        // single-image kinds below pass 0.
                        _ResetImageRectValue(par, defaultValues, par.Index, imgPath, forWichOrientation);
                        break;
                    case DisplayItem.DefaultUserBackground:
                    case DisplayItem.CustomerLogo:
                    case DisplayItem.SplashScreen:
                    case DisplayItem.Gear:
                    case DisplayItem.AnalogueClock:
                        {
                            // These kinds are reset as image index 0, using the imgPath computed
                            // above.
                            _ResetImageRectValue(par, defaultValues, 0, imgPath, forWichOrientation);
                        }
                        break;
                    case DisplayItem.LiftDir:
                        {
                            // imgInd starts at 0, so a LiftDir parameter that is not an Image
                            // property, such as a coordinate, is reset against the default image
                            // at index 0.
                            int imgInd = 0;
                            if (par.PropertyName == TargetDisplayParameter.PropertyNames.Image)
                            {
                                // par.Index is first mapped as an up-frame. A parent of
                                // NumFramesDown or NumStaticImages remaps it through the matching
                                // table, so the index is read relative to the frame list it
                                // belongs to.
                                imgInd = ((LiftDir)par.RelatedDisplayRect).ImageIndexOfFrameUp(par.Index);

                                if (par.Parent != null && par.Parent.PropertyName == TargetDisplayParameter.PropertyNames.NumFramesDown)
                                    imgInd = ((LiftDir)par.RelatedDisplayRect).ImageIndexOfFrameDown(par.Index);
                                else if (par.Parent != null && par.Parent.PropertyName == TargetDisplayParameter.PropertyNames.NumStaticImages)
                                    imgInd = ((LiftDir)par.RelatedDisplayRect).ImageIndexOfStaticImage(par.Index);
                            }

                            // A negative imgInd from the mapping skips the lookup and leaves an
                            // empty path. The built-in frame table is used only for a
                            // non-negative index.
                            if (im != null && imgInd > -1)
                            {
                                // The rectangle's own default table is tried first. If it throws,
                                // the path falls back to the built-in DEFAULT_LIFT_DIR_FRAMES
                                // entry under StartupDirImgPath.
                                try
                                {
                                    imgPath = im.get_DefaultImage(forWichOrientation, imgInd);
                                }
                                catch
                                {
                                    // The fallback path is StartupDirImgPath followed directly by
                                    // the frame name. For example, imgInd 2 yields
                                    // StartupDirImgPath concatenated with
                                    // DEFAULT_LIFT_DIR_FRAMES[2].
                                    imgPath = String.Format("{0}{1}", Global.StartupDirImgPath, Global.DEFAULT_LIFT_DIR_FRAMES[imgInd]);
                                }
                            }
                            else if (imgInd > -1)
                                imgPath = String.Format("{0}{1}", Global.StartupDirImgPath, Global.DEFAULT_LIFT_DIR_FRAMES[imgInd]);
                            else
                                imgPath = "";

                            // The mapped imgInd is passed on, not par.Index. When it is negative,
                            // the helper receives an empty path.
                            _ResetImageRectValue(par, defaultValues, imgInd, imgPath, forWichOrientation);
                        }
                        break;

                    case DisplayItem.LiftState:
                        // For lift state, the default path is chosen by the rectangle's
                        // SelectedImage rather than by par.Index. The check against Images.Length
                        // skips the lookup for an out-of-range selection, which keeps the imgPath
                        // computed earlier.
                        int imageIndex = ((LiftState)par.RelatedDisplayRect).SelectedImage;
                        if (imageIndex > -1 && imageIndex < ((LiftState)par.RelatedDisplayRect).Images.Length)
                        {
                            // The same two-level lookup as LiftDir: the rectangle's default table
                            // first, then the built-in first-frame table under
                            // StartupStateImgPath. The built-in table is used if the lookup throws
                            // or if the rectangle is not an image rectangle.
                            if (im != null && imageIndex > -1)
                            {
                                try
                                {
                                    imgPath = im.get_DefaultImage(forWichOrientation, imageIndex);
                                }
                                catch
                                {
                                    imgPath = String.Format("{0}{1}", Global.StartupStateImgPath, Global.DEFAULT_LIFT_STATE_FIRST_FRAMES[imageIndex]);
                                }
                            }
                            else
                                imgPath = String.Format("{0}{1}", Global.StartupStateImgPath, Global.DEFAULT_LIFT_STATE_FIRST_FRAMES[imageIndex]);
                        }

                        // The helper gets par.Index, but the path follows SelectedImage. For
                        // example, with SelectedImage 2 and par.Index 0, slot 0 is reset to the
                        // default path of image 2.
                        _ResetImageRectValue(par, defaultValues, par.Index, imgPath, forWichOrientation);
                        break;
                    case DisplayItem.Alarm:
                        // Alarm ignores imgPath and resets to a fixed alarm.png in the state image
                        // folder, at index 0.
                        _ResetImageRectValue(par, defaultValues, 0, String.Format("{0}{1}", Global.StartupStateImgPath, @"alarm.png"), forWichOrientation);
                        break;

                    case DisplayItem.LiftStateMessage:
                        // Negative indexes are clamped to 0 before reaching the text helper, and
                        // positive ones pass through: -1 becomes 0 and 2 stays 2.
                        int sInd = 0;

                        if (par.Index > 0)
                            sInd = par.Index;

                        _ResetTextRectValue(par, defaultValues, sInd, drText, defaultFont, fontBrush, UseGrad, WShadow, isScrolling, textAlign, forWichOrientation);
                        break;
                    case DisplayItem.DateMessage:
                        int sInd2 = 0;

                        if (par.Index > 0)
                            sInd2 = par.Index;

                        // For DateMessage items the rectangle must be a DateMsg, because the calls
                        // below use tempDateMsg directly and cast tmpRect to DateMsg.
                        DateMsg tempDateMsg = par.RelatedDisplayRect as DateMsg;

                        // The preview text starts empty and is rebuilt only when the parameter
                        // sits under the month or weekday list; otherwise the text helper receives
                        // an empty string.
                        drText = "";
                        if(par.Parent != null)
                        {
                            if (par.Parent.PropertyName == TargetDisplayParameter.PropertyNames.MonthsText)
                            {
                                // The default month name for entry sInd2 is stored in the month
                                // list before BuildPreviewText runs, so the preview is built after
                                // the restore.
                                tempDateMsg.set_MonthStrings(sInd2, tempDateMsg.DefaultMonthText(forWichOrientation, sInd2));
                                //Строим текущую преф. строку, которая будет отображена в предпросмотре
                                drText = tempDateMsg.BuildPreviewText(tempDateMsg.DateStyle);
                            }

                            else if (par.Parent.PropertyName == TargetDisplayParameter.PropertyNames.WeekdaysText)
                            {
                                // Weekday names come from the rectangle's own per-orientation
                                // defaults here, whereas ResetSelectedValue70 takes them from
                                // Global.Strings.
                                tempDateMsg.set_WeekdayStrings(sInd2, tempDateMsg.DefaultWeekdayText(forWichOrientation, sInd2));
                                //Строим текущую преф. строку, которая будет отображена в предпросмотре
                                drText = tempDateMsg.BuildPreviewText(tempDateMsg.DateStyle);
                            }
                        }
                        

                        // sInd2 is used only to pick the month or weekday entry; the text helper
                        // always gets index 0 for this item kind.
                        _ResetTextRectValue(par, defaultValues, 0, drText, defaultFont, fontBrush, UseGrad, WShadow, isScrolling, textAlign, forWichOrientation);

                                // The date format flags are restored after the text helper runs,
                                // each from the DateMsg default array for the orientation. Only
                                // the flag named by PropertyName changes; this method also covers
                                // SpanOnTwoRows.
                                if (par.PropertyName == TargetDisplayParameter.PropertyNames.DateStyle)
                                    tempDateMsg.DateStyle = ((DateMsg)tmpRect).DefaultDateStyle[forWichOrientation];
                                else if (par.PropertyName == TargetDisplayParameter.PropertyNames.DateStyleUseAngloFmt)
                                    tempDateMsg.UseAngloSaxonFormat = ((DateMsg)tmpRect).DefaultUseAngloSaxonFormat[forWichOrientation];
                                else if (par.PropertyName == TargetDisplayParameter.PropertyNames.SpanOnTwoRows)
                                    tempDateMsg.SplitOn2Rows = ((DateMsg)tmpRect).DefaultSplitOn2Rows[forWichOrientation];
                            break;
                    case DisplayItem.TimeMessage:
                        // TimeMessage clamps its index the same way as LiftStateMessage and uses
                        // the drText from the generic preview lookup.
                        int sInd3 = 0;

                        if (par.Index > 0)
                            sInd3 = par.Index;


                        _ResetTextRectValue(par, defaultValues, sInd3, drText, defaultFont, fontBrush, UseGrad, WShadow, isScrolling, textAlign, forWichOrientation);
                        break;

                    //Текстовые DisplayItems
                    case DisplayItem.DateMsg:
                        // These text kinds all reset at index 0 with the shared styling and
                        // preview text gathered above; they differ only in their case labels.
                        _ResetTextRectValue(par, defaultValues, 0, drText, defaultFont, fontBrush, UseGrad, WShadow, isScrolling, textAlign, forWichOrientation);
                        break;
                    case DisplayItem.TimeMsg:
                        _ResetTextRectValue(par, defaultValues, 0, drText, defaultFont, fontBrush, UseGrad, WShadow, isScrolling, textAlign, forWichOrientation);
                        break;
                    case DisplayItem.VocJam:
                        _ResetTextRectValue(par, defaultValues, 0, drText, defaultFont, fontBrush, UseGrad, WShadow, isScrolling, textAlign, forWichOrientation);
                        break;
                    case DisplayItem.FloorMessage:
                        _ResetTextRectValue(par, defaultValues, 0, drText, defaultFont, fontBrush, UseGrad, WShadow, isScrolling, textAlign, forWichOrientation);
                        break;
                    case DisplayItem.SelFloor:
                    case DisplayItem.KeyFloor:
                        _ResetTextRectValue(par, defaultValues, 0, drText, defaultFont, fontBrush, UseGrad, WShadow, isScrolling, textAlign, forWichOrientation);
                        break;
                    case DisplayItem.DoorState:
                        _ResetTextRectValue(par, defaultValues, 0, drText, defaultFont, fontBrush, UseGrad, WShadow, isScrolling, textAlign, forWichOrientation);
                        break;
                    case DisplayItem.JollyMessage:
                        _ResetTextRectValue(par, defaultValues, 0, drText, defaultFont, fontBrush, UseGrad, WShadow, isScrolling, textAlign, forWichOrientation);
                        break;
                    // JamFloor has a case only in this method, so it is reset for the 4.3-inch
                    // layout but not for the 7-inch one.
                    case DisplayItem.JamFloor:
                        _ResetTextRectValue(par, defaultValues, 0, drText, defaultFont, fontBrush, UseGrad, WShadow, isScrolling, textAlign, forWichOrientation);
                        break;
                    case DisplayItem.Weigth:
                        _ResetTextRectValue(par, defaultValues, 0, drText, defaultFont, fontBrush, UseGrad, WShadow, isScrolling, textAlign, forWichOrientation);
                        break;
                    case DisplayItem.Load:
                        _ResetTextRectValue(par, defaultValues, 0, drText, defaultFont, fontBrush, UseGrad, WShadow, isScrolling, textAlign, forWichOrientation);
                        break;
                }
            }
        }

        /// <summary>
        ///  Устанавливает первоначальные значения компонентов
        ///  для TFT_70
        /// </summary>
        public void ResetSelectedValue70(TargetDisplayParameter par, StandardRotations currentDisplayRotation)
        {
            // Same orientation mapping as ResetSelectedValue43: 1 for 90 or 270 degrees, 0
            // otherwise.
            int forWichOrientation = 0;
            if (currentDisplayRotation == StandardRotations._270deg || currentDisplayRotation == StandardRotations._90deg)
                forWichOrientation = 1;

            if (par.RelatedOptionsGroup != null)
            {
                // As in the 4.3-inch method, each case copies one field from the defaults for the
                // orientation, and parameters with no options group fall through to the rectangle
                // branch.
                DisplayOptions tempOptions = par.RelatedOptionsGroup.DefaultOptions[forWichOrientation];


                switch (par.PropertyName)
                {
                    #region Обработка не соответствующего параметра
                    case TargetDisplayParameter.PropertyNames.WorkingMode:
                        // Unlike the 4.3-inch method, the working mode comes only from the group's
                        // defaults; m_Mode is not consulted.
                        par.RelatedOptionsGroup.WorkingMode = tempOptions.WorkingMode;
                        break;
                    case TargetDisplayParameter.PropertyNames.TargetLanguage:
                        par.RelatedOptionsGroup.TargetLanguage = tempOptions.TargetLanguage;
                        //Обновляем графическое представление категорий, т. к. смена языка может вносить свои коррективы в количество и содержание категорий
                        Global.AppMainWindow.UpdateSynthLanguageColumns();
                        break;
                    case TargetDisplayParameter.PropertyNames.TargetLanguage2:
                        par.RelatedOptionsGroup.TargetLanguage2 = tempOptions.TargetLanguage2;
                        //Обновляем графическое представление категорий, т. к. смена языка может вносить свои коррективы в количество и содержание категорий
                        Global.AppMainWindow.UpdateSynthLanguageColumns();
                        break;
                    case TargetDisplayParameter.PropertyNames.MenuLanguage:
                        // Menu and synth languages are reset without the synth language column
                        // refresh that follows TargetLanguage and TargetLanguage2.
                        par.RelatedOptionsGroup.MenuLanguage = tempOptions.MenuLanguage;
                        break;
                    case TargetDisplayParameter.PropertyNames.SynthLanguage:
                        par.RelatedOptionsGroup.SynthLanguage = tempOptions.SynthLanguage;
                        break;
                    case TargetDisplayParameter.PropertyNames.AutoTurnOff:
                        par.RelatedOptionsGroup.DisplayLight.AutoTurnOff_Seconds = tempOptions.DisplayLight.AutoTurnOff_Seconds;
                        break;
                    case TargetDisplayParameter.PropertyNames.LightLevel:
                        par.RelatedOptionsGroup.DisplayLight.Light_Level = tempOptions.DisplayLight.Light_Level;
                        break;
                    case TargetDisplayParameter.PropertyNames.GongType:
                        par.RelatedOptionsGroup.Gong.GongType = tempOptions.Gong.GongType;
                        break;
                    case TargetDisplayParameter.PropertyNames.GongVolume:
                        par.RelatedOptionsGroup.Gong.GongVolume = tempOptions.Gong.GongVolume;
                        break;
                    case TargetDisplayParameter.PropertyNames.SynthVolume:
                        par.RelatedOptionsGroup.SynthVolume = tempOptions.SynthVolume;
                        break;
                    case TargetDisplayParameter.PropertyNames.PhasingFloor:
                        par.RelatedOptionsGroup.PhasingFloor = tempOptions.PhasingFloor;
                        break;
                    // These properties are matched, but no value is reset for them in this layout.
                    // That includes the contact type and screen-saver timings that
                    // ResetSelectedValue43 restores.
                    case TargetDisplayParameter.PropertyNames.ContactType:
                    case TargetDisplayParameter.PropertyNames.ScrSaverActivationTime:
                    case TargetDisplayParameter.PropertyNames.ScrSaverDuration:
                    case TargetDisplayParameter.PropertyNames.BackgroundColor:
                    case TargetDisplayParameter.PropertyNames.DefaultBackgroundActivationTime:
                    case TargetDisplayParameter.PropertyNames.DefaultBackgroundDuration:
                    case TargetDisplayParameter.PropertyNames.AntiBounceTime:
                    case TargetDisplayParameter.PropertyNames.StandByLevel:
                    case TargetDisplayParameter.PropertyNames.SpanOnTwoRows:
                        break;
                        #endregion
                }
            }
            else if (par.RelatedDisplayRect != null)
            {
                //Будем использовать реальные координаты и размер графического примитива, в соответствии с ориентацией дисплея
                System.Drawing.Rectangle drRect = par.RelatedDisplayRect.get_DefaultRect(forWichOrientation);
                Int32Rect defaultValues = new Int32Rect(drRect.X, drRect.Y, drRect.Width, drRect.Height);
                ImageDisplayRect im = par.RelatedDisplayRect as ImageDisplayRect;
                string imgPath = ""; //Тут должен быть путь к изображению по-умолчанию, если изображение обсуждается.

                // The same Image-only default lookup by par.Index as the 4.3-inch method; a
                // failure leaves imgPath empty.
                if (im != null && par.PropertyName == TargetDisplayParameter.PropertyNames.Image && par.Index > -1)
                {
                    try
                    {
                        imgPath = im.get_DefaultImage(forWichOrientation, par.Index);
                    }
                    catch{}
                }

                // The fallback text styling is identical to the 4.3-inch method and is replaced by
                // the rectangle's defaults when it is a text rectangle.
                System.Drawing.Font defaultFont = new System.Drawing.Font("Times New Roman", 20);
                System.Drawing.SolidBrush fontBrush = new System.Drawing.SolidBrush(System.Drawing.Color.Red);
                TextDisplayRect.TextAlignments textAlign = TextDisplayRect.TextAlignments.Left;
                bool UseGrad = false;
                bool WShadow = false;
                TextDisplayRect.ScrollingTypes isScrolling = TextDisplayRect.ScrollingTypes.None;
                string drText = "";
                TextDisplayRect tmpRect = par.RelatedDisplayRect as TextDisplayRect;
                if (tmpRect != null)
                {
                    defaultFont = tmpRect.get_DefaultFontStyle(forWichOrientation);
                    fontBrush = tmpRect.get_DefaultFontColor(forWichOrientation);
                    textAlign = tmpRect.get_DefaultTextAlignment(forWichOrientation);
                    UseGrad = tmpRect.get_DefaultUseGradient(forWichOrientation);
                    WShadow = tmpRect.get_DefaultUseShadow(forWichOrientation);
                    isScrolling = tmpRect.get_DefaultScrolling(forWichOrientation);
                    if (!(tmpRect is DateMsg))
                    {
                        try
                        {
                            drText = tmpRect.get_DefaultPreviewText(forWichOrientation, par.Index > 0 ? par.Index : 0);
                        }
                        catch { }
                    }
                }

                // Dispatch by item kind, as in ResetSelectedValue43, with the per-kind differences
                // noted below. Gear has no case here and gets no reset.
                switch (par.RelatedDisplayRect.ItemName)
                {
                    case DisplayItem.UserBackground:
                        _ResetImageRectValue(par, defaultValues, par.Index, imgPath, forWichOrientation);
                        break;
                    case DisplayItem.DefaultUserBackground:
                        // Unlike the 4.3-inch method, DefaultUserBackground, CustomerLogo and
                        // SplashScreen pass par.Index to the helper instead of 0.
                        _ResetImageRectValue(par, defaultValues, par.Index, imgPath, forWichOrientation);
                        break;
                    case DisplayItem.CustomerLogo:
                    case DisplayItem.SplashScreen:
                        {
                            _ResetImageRectValue(par, defaultValues, par.Index, imgPath, forWichOrientation);
                        }
                        break;
                    case DisplayItem.AnalogueClock:
                        {
                            // AnalogueClock ignores imgPath and resets to a fixed image file in
                            // the logos folder, at index 0.
                            _ResetImageRectValue(par, defaultValues, 0, String.Format("{0}{1}", Global.StartupLogosImgPath, @"vietato.png"), forWichOrientation);
                        }
                        break;
                    case DisplayItem.LiftDir:
                        {
                            int imgInd = 0;
                            // defaultImgInd starts at -1, so a LiftDir parameter that is not an
                            // Image property gets an empty imgPath. Here the slot being reset and
                            // the default image for that slot are tracked by separate indexes.
                            int defaultImgInd = -1;
                            if (par.PropertyName == TargetDisplayParameter.PropertyNames.Image)
                            {
                                imgInd = ((LiftDir)par.RelatedDisplayRect).ImageIndexOfFrameUp(par.Index);
                                // For each frame list, both the current slot and its default image
                                // index are computed. For example, a NumFramesDown child with
                                // Index 1 gets imgInd from ImageIndexOfFrameDown(1) and
                                // defaultImgInd from DefaultImageIndexOfFrameDown(orientation, 1).
                                defaultImgInd = ((LiftDir)par.RelatedDisplayRect).DefaultImageIndexOfFrameUp(forWichOrientation, par.Index);

                                if (par.Parent != null && par.Parent.PropertyName == TargetDisplayParameter.PropertyNames.NumFramesDown)
                                {
                                    imgInd = ((LiftDir)par.RelatedDisplayRect).ImageIndexOfFrameDown(par.Index);
                                    defaultImgInd = ((LiftDir)par.RelatedDisplayRect).DefaultImageIndexOfFrameDown(forWichOrientation, par.Index);
                                }
                                else if (par.Parent != null && par.Parent.PropertyName == TargetDisplayParameter.PropertyNames.NumStaticImages)
                                {
                                    imgInd = ((LiftDir)par.RelatedDisplayRect).ImageIndexOfStaticImage(par.Index);
                                    defaultImgInd = ((LiftDir)par.RelatedDisplayRect).DefaultImageIndexOfStaticImage(forWichOrientation, par.Index);
                                }
                            }

                            // Unlike the 4.3-inch method, the built-in frame table is not used
                            // when the rectangle is not an image rectangle; imgPath is then empty.
                            // The table is consulted only when the rectangle's own lookup throws.
                            if (im != null && defaultImgInd > -1)
                            {
                                try
                                {
                                    imgPath = im.get_DefaultImage(forWichOrientation, defaultImgInd);
                                }
                                catch
                                {
                                    // The fallback is indexed by defaultImgInd, not by the slot
                                    // index, so the built-in frame name matches the default image
                                    // chosen for that slot.
                                    imgPath = String.Format("{0}{1}", Global.StartupDirImgPath, Global.DEFAULT_LIFT_DIR_FRAMES[defaultImgInd]);
                                }
                            }
                            else
                                imgPath = "";

                            // The slot index imgInd is paired with the default path found through
                            // defaultImgInd.
                            _ResetImageRectValue(par, defaultValues, imgInd, imgPath, forWichOrientation);
                        }
                        break;

                    case DisplayItem.LiftState:
                        // LiftState uses par.Index and the imgPath from the generic lookup at the
                        // top, with no SelectedImage handling and no built-in fallback.
                        _ResetImageRectValue(par, defaultValues, par.Index, imgPath, forWichOrientation);
                        break;
                    case DisplayItem.Alarm:
                        _ResetImageRectValue(par, defaultValues, 0, String.Format("{0}{1}", Global.StartupStateImgPath, @"alarm.png"), forWichOrientation);
                        break;

                    case DisplayItem.LiftStateMessage:
                        int sInd = 0;

                        if (par.Index > 0)
                            sInd = par.Index;

                        _ResetTextRectValue(par, defaultValues, sInd, drText, defaultFont, fontBrush, UseGrad, WShadow, isScrolling, textAlign, forWichOrientation);
                        break;
                    case DisplayItem.DateMessage:
                        int sInd2 = 0;

                        if (par.Index > 0)
                            sInd2 = par.Index;

                        DateMsg tempDateMsg = par.RelatedDisplayRect as DateMsg;

                        drText = "";
                        if (par.Parent != null)
                        {
                            if (par.Parent.PropertyName == TargetDisplayParameter.PropertyNames.MonthsText)
                            {
                                tempDateMsg.set_MonthStrings(sInd2, tempDateMsg.DefaultMonthText(forWichOrientation, sInd2));
                                //Строим текущую преф. строку, которая будет отображена в предпросмотре
                                drText = tempDateMsg.BuildPreviewText(tempDateMsg.DateStyle);
                            }

                            else if (par.Parent.PropertyName == TargetDisplayParameter.PropertyNames.WeekdaysText)
                            {
                                // Weekday defaults come from Global.Strings keyed by
                                // DEFAULT_WEEKDAYS_KEYS[sInd2], not from the rectangle's
                                // per-orientation defaults as in the 4.3-inch method.
                                tempDateMsg.set_WeekdayStrings(sInd2, Global.Strings(Global.DEFAULT_WEEKDAYS_KEYS[sInd2]));
                                //Строим текущую преф. строку, которая будет отображена в предпросмотре
                                drText = tempDateMsg.BuildPreviewText(tempDateMsg.DateStyle);
                            }
                        }


                        _ResetTextRectValue(par, defaultValues, 0, drText, defaultFont, fontBrush, UseGrad, WShadow, isScrolling, textAlign, forWichOrientation);

                        // Only DateStyle and the Anglo-Saxon flag are restored here; SplitOn2Rows
                        // is not reset for this layout.
                        if (par.PropertyName == TargetDisplayParameter.PropertyNames.DateStyle)
                            tempDateMsg.DateStyle = ((DateMsg)tmpRect).DefaultDateStyle[forWichOrientation];
                        else if (par.PropertyName == TargetDisplayParameter.PropertyNames.DateStyleUseAngloFmt)
                            tempDateMsg.UseAngloSaxonFormat = ((DateMsg)tmpRect).DefaultUseAngloSaxonFormat[forWichOrientation];
                        break;

                    case DisplayItem.TimeMessage:
                        int sInd3 = 0;

                        if (par.Index > 0)
                            sInd3 = par.Index;


                        // TimeMessage passes the clamped index, for example 0 for Index -1 and 4
                        // for Index 4, together with the generic preview text.
                        _ResetTextRectValue(par, defaultValues, sInd3, drText, defaultFont, fontBrush, UseGrad, WShadow, isScrolling, textAlign, forWichOrientation);
                        break;

                    //Текстовые DisplayItems
                    case DisplayItem.DateMsg:
                        // These text kinds reset at index 0 with the shared defaults. JamFloor has
                        // no case here, so it gets no reset in the 7-inch layout.
                        _ResetTextRectValue(par, defaultValues, 0, drText, defaultFont, fontBrush, UseGrad, WShadow, isScrolling, textAlign, forWichOrientation);
                        break;
                    case DisplayItem.TimeMsg:
                        _ResetTextRectValue(par, defaultValues, 0, drText, defaultFont, fontBrush, UseGrad, WShadow, isScrolling, textAlign, forWichOrientation);
                        break;
                    case DisplayItem.VocJam:
                        _ResetTextRectValue(par, defaultValues, 0, drText, defaultFont, fontBrush, UseGrad, WShadow, isScrolling, textAlign, forWichOrientation);
                        break;
                    case DisplayItem.FloorMessage:
                        _ResetTextRectValue(par, defaultValues, 0, drText, defaultFont, fontBrush, UseGrad, WShadow, isScrolling, textAlign, forWichOrientation);
                        break;
                    case DisplayItem.SelFloor:
                    case DisplayItem.KeyFloor:
                        _ResetTextRectValue(par, defaultValues, 0, drText, defaultFont, fontBrush, UseGrad, WShadow, isScrolling, textAlign, forWichOrientation);
                        break;
                    case DisplayItem.DoorState:
                        _ResetTextRectValue(par, defaultValues, 0, drText, defaultFont, fontBrush, UseGrad, WShadow, isScrolling, textAlign, forWichOrientation);
                        break;
                    case DisplayItem.JollyMessage:
                        _ResetTextRectValue(par, defaultValues, 0, drText, defaultFont, fontBrush, UseGrad, WShadow, isScrolling, textAlign, forWichOrientation);
                        break;
                    case DisplayItem.Weigth:
                        _ResetTextRectValue(par, defaultValues, 0, drText, defaultFont, fontBrush, UseGrad, WShadow, isScrolling, textAlign, forWichOrientation);
                        break;
                    case DisplayItem.Load:
                        _ResetTextRectValue(par, defaultValues, 0, drText, defaultFont, fontBrush, UseGrad, WShadow, isScrolling, textAlign, forWichOrientation);
                        break;

                    //Специальные параметры
                    case DisplayItem.DrawLines:
                        // DrawLines and PhasingState appear only in this dispatch and go through
                        // the fixed-size helper, which receives the default rectangle and
                        // orientation but no image or text data.
                        _ResetFixedSizeRectValue(par, defaultValues, forWichOrientation);
                        break;
                    case DisplayItem.PhasingState:
                        _ResetFixedSizeRectValue(par, defaultValues, forWichOrientation);
                        break;
                }
            }
        }

        /// <summary>
        /// Applies one default geometry or Used value to the parameter's rectangle. It returns true
        /// when PropertyName was one it handles and false, with nothing changed, for any other
        /// property.
        /// </summary>
        private bool _ResetRectValue(TargetDisplayParameter par, Int32Rect defaultValues, int forWichOrientation)
        {
            switch (par.PropertyName)
            {
                case TargetDisplayParameter.PropertyNames.Used:
                    // Used is restored by the rectangle itself from its per-orientation default,
                    // not from defaultValues.
                    par.RelatedDisplayRect.ResetDefaultIsUsed(forWichOrientation);
                    break;
                case TargetDisplayParameter.PropertyNames.Left:
                    par.RelatedDisplayRect.Left = defaultValues.X;
                    break;
                case TargetDisplayParameter.PropertyNames.Top:
                    par.RelatedDisplayRect.Top = defaultValues.Y;
                    break;
                case TargetDisplayParameter.PropertyNames.Width:
                    par.RelatedDisplayRect.Width = defaultValues.Width;
                    break;
                case TargetDisplayParameter.PropertyNames.Height:
                    par.RelatedDisplayRect.Height = defaultValues.Height;
                    break;
                case TargetDisplayParameter.PropertyNames.Coordinates:
                    // Coordinates resets all four fields at once. For example, defaults (10, 20,
                    // 200, 50) set Left 10, Top 20, Width 200 and Height 50.
                    par.RelatedDisplayRect.Left = defaultValues.X;
                    par.RelatedDisplayRect.Top = defaultValues.Y;
                    par.RelatedDisplayRect.Width = defaultValues.Width;
                    par.RelatedDisplayRect.Height = defaultValues.Height;
                    break;

                // Any other property, such as a font or an image, is left unchanged and reported
                // with false.
                default:
                    return false;
            }
            return true;
        }
    }
}
