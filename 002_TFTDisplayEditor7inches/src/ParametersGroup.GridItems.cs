/*
 * Resets single properties of the display rects behind the property grid to their per-orientation
 * defaults, applies default rectangles and drawing limits to every rect, and keeps grid rows in
 * step with rect state by assigning the "{REFRESH}" marker to parameter values.
 * m_TargetDisplayParameters holds one top-level TargetDisplayParameter per rect, whose Details are
 * its rows and may nest one more level; m_SelectedRect picks which one most methods act on. User
 * edits follow one order: keep the previous value, write the new one, call DrawDisplay, then
 * record an undo step unless the main window's IsRestoringAction flag is set.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Threading;


using System.Drawing;

using TFTDisplayEditor_7_inches.DisplayRects.Image;

using LordaLia.Drawing.DisplayRects;
using LordaLia.Wpf.Controls;

namespace TFTDisplayEditor_7_inches
{
    /// <summary>
    /// Logica di interazione per ParametersGroup.xaml
    /// </summary>
    public partial class ParametersGroup : UserControl
    {
        #region private methods

        /// <summary>
        /// Resets one property of an image rect for orientation forWichOrientation. _ResetRectValue
        /// runs first with the default rectangle; when it returns true the parameter counts as
        /// handled and the switch is skipped. Otherwise most cases take the orientation's entry of
        /// a Default array and assign it to par.Value as a string, so the value goes through the
        /// parameter rather than straight into the rect.
        /// </summary>
        private void    _ResetImageRectValue(TargetDisplayParameter par, Int32Rect defaultValues, int imageIndex, string imageName, int forWichOrientation)
        {
            if (_ResetRectValue(par, defaultValues, forWichOrientation))
                return;

            // Each case casts RelatedDisplayRect with as to the type that owns that default. Only
            // the Image case wraps its work in try. In the other cases, a rect of another type or
            // an orientation outside the default array throws out of this method.
            switch (par.PropertyName)
            {
                case TargetDisplayParameter.PropertyNames.Image:
                    // An empty name means no image. A name that does not exist on disk is first
                    // copied from the image folder the default projects of the current resolution
                    // and rotation share (default_h_images for default_h_en.ssd, as the project
                    // loader names it). A failed copy is ignored, and set_Image is still attempted
                    // with the same name.
                    if (imageName != "" && !File.Exists(imageName))
                    {
                        try
                        {
                            string      bkPath = Global.DefaultProjectPath(Properties.Settings.Default.Resolution, Global.CurrentDisplayRotation);
                            // Worked path: for a bkPath of dir\default_h_en.ssd, the name without
                            // extension is default_h_en (12 characters). Dropping the last 3
                            // leaves default_h, so an image called x.bmp is looked up as
                            // dir\default_h_images\x.bmp. A default-project name shorter than 3
                            // characters makes Substring throw, which the empty catch absorbs just
                            // like a failed copy.
                            string      tmpPath = string.Format(@"{0}\{1}_images\{2}", Path.GetDirectoryName(bkPath), Path.GetFileNameWithoutExtension(bkPath).Substring(0, Path.GetFileNameWithoutExtension(bkPath).Length - 3), Path.GetFileName(imageName));
                            // The copy goes to imageName itself, the path just found missing;
                            // File.Copy throws when the source file does not exist.
                            File.Copy(tmpPath, imageName);
                        }
                        catch   { }
                    }
                    // imageIndex is narrowed to short for set_Image. A rect that is not an
                    // ImageDisplayRect makes the cast null, so the call throws and the exception
                    // is swallowed here.
                    try
                    {
                        (par.RelatedDisplayRect as ImageDisplayRect).set_Image((short)imageIndex, imageName);
                    }
                    catch { }

                    // Only the background item triggers m_BackgroundImagesChanged() after its image
                    // is reset. Failures there are swallowed so the reset of the other properties
                    // is not interrupted.
                    if (par.RelatedDisplayRect.ItemName == DisplayItem.UserBackground)
                        try
                        {
                            m_BackgroundImagesChanged();
                        }
                        catch   { }

                    break;

                case TargetDisplayParameter.PropertyNames.DefaultBackgroundActivationTime:
                    par.Value = (par.RelatedDisplayRect as DefaultUserBkGndImage).DefaultActivationTime[forWichOrientation].ToString();
                    break;

                case TargetDisplayParameter.PropertyNames.DefaultBackgroundDuration:
                    par.Value = (par.RelatedDisplayRect as DefaultUserBkGndImage).DefaultDuration[forWichOrientation].ToString();
                    break;

                case TargetDisplayParameter.PropertyNames.LinkToFloor:
                    par.Value = (par.RelatedDisplayRect as BackgroundDisplayRect).DefaultLinkToFloor[forWichOrientation].ToString();
                    break;

                case TargetDisplayParameter.PropertyNames.SlideShowInterval:
                    par.Value = (par.RelatedDisplayRect as BackgroundDisplayRect).DefaultSlideShowTime[forWichOrientation].ToString();
                    break;

                case TargetDisplayParameter.PropertyNames.NumFramesUp:
                    par.Value = (par.RelatedDisplayRect as AnimatedImageDisplayRect).DefaultNumFramesUp[forWichOrientation].ToString();
                    break;

                case TargetDisplayParameter.PropertyNames.NumFramesDown:
                    par.Value = (par.RelatedDisplayRect as AnimatedImageDisplayRect).DefaultNumFramesDown[forWichOrientation].ToString();
                    break;

                case TargetDisplayParameter.PropertyNames.NumStaticImages:
                    par.Value = (par.RelatedDisplayRect as AnimatedImageDisplayRect).DefaultNumStaticImages[forWichOrientation].ToString();
                    break;

                // AnimationMode is the one case here that writes the default straight into the
                // rect's property instead of going through par.Value.
                case TargetDisplayParameter.PropertyNames.AnimationMode:
                    (par.RelatedDisplayRect as AnimatedImageDisplayRect).AnimationType = (par.RelatedDisplayRect as AnimatedImageDisplayRect).DefaultAnimationType[forWichOrientation];
                    break;

                case TargetDisplayParameter.PropertyNames.AnimationSpeed:
                    par.Value = (par.RelatedDisplayRect as AnimatedImageDisplayRect).DefaultAnimationSpeed[forWichOrientation].ToString();
                    break;

                // MediaFile and the three text properties are left untouched by this method;
                // _ResetFixedSizeRectValue has its own MediaFile case keyed by par.Index.
                case TargetDisplayParameter.PropertyNames.MediaFile:
                break;

                case TargetDisplayParameter.PropertyNames.PreviewText:
                case TargetDisplayParameter.PropertyNames.PreviewTextCount:
                case TargetDisplayParameter.PropertyNames.TextAlignment:
                break;
            }
        }

        /// <summary>
        /// Same pattern as the image version, for text rects. The caller passes the defaults in
        /// (font, colour, flags, scrolling, alignment and preview text), and each case writes them
        /// directly onto the TextDisplayRect without going through par.Value. forWichOrientation
        /// reaches only _ResetRectValue.
        /// </summary>
        private void    _ResetTextRectValue(TargetDisplayParameter par, Int32Rect defaultValues, int textIndex, string text, Font font, System.Drawing.Brush fontColor
                                            , bool useGradient, bool useShadow, TextDisplayRect.ScrollingTypes scrolling, TextDisplayRect.TextAlignments alignment, int forWichOrientation)
        {
            if (_ResetRectValue(par, defaultValues, forWichOrientation))
                return;

            // as yields null when the rect is not a TextDisplayRect, and any case below would then
            // throw.
            TextDisplayRect     tdr = par.RelatedDisplayRect as TextDisplayRect;
            switch (par.PropertyName)
            {
                case TargetDisplayParameter.PropertyNames.Font:
                    tdr.FontStyle = font;
                    break;

                case TargetDisplayParameter.PropertyNames.FontColor:
                    // Only a SolidBrush survives this cast; any other Brush kind leaves FontColor
                    // null.
                    tdr.FontColor = fontColor as SolidBrush;
                    break;

                case TargetDisplayParameter.PropertyNames.UseGradient:
                    tdr.UseGradient = useGradient;
                    break;

                case TargetDisplayParameter.PropertyNames.UseShadow:
                    tdr.UseShadow = useShadow;
                    break;

                case TargetDisplayParameter.PropertyNames.Scrolling:
                    tdr.Scrolling = scrolling;
                    break;

                case TargetDisplayParameter.PropertyNames.TextAlignment:
                    tdr.TextAlignment = alignment;
                    break;

                case TargetDisplayParameter.PropertyNames.PreviewText:
                    // textIndex picks which preview string slot is reset; PreviewTextCount below
                    // is left as it is.
                    tdr.set_PreviewText(textIndex, text);
                    break;

                case TargetDisplayParameter.PropertyNames.PreviewTextCount:
                    break;
            }
        }

        /// <summary>
        /// Resets one property of a fixed-size rect. Unlike the image and text versions, it does
        /// not call _ResetRectValue: Used, position, clock and playlist settings are all handled
        /// here. Width, Height and Image are never changed. Defaults come from defaultRect or from
        /// the rect's own per-orientation arrays.
        /// </summary>
        private void    _ResetFixedSizeRectValue(TargetDisplayParameter par, Int32Rect defaultRect, int forWichOrientation)
        {
            switch (par.PropertyName)
            {
                case TargetDisplayParameter.PropertyNames.Used:
                    // Used is restored by the rect itself from its default for the given
                    // orientation.
                    par.RelatedDisplayRect.ResetDefaultIsUsed(forWichOrientation);
                break;

                case TargetDisplayParameter.PropertyNames.Left:
                    par.RelatedDisplayRect.Left = defaultRect.X;
                break;

                case TargetDisplayParameter.PropertyNames.Top:
                    par.RelatedDisplayRect.Top = defaultRect.Y;
                break;

                // Coordinates resets both axes at once: a default of X=10, Y=20 puts the rect at
                // Left 10, Top 20 regardless of its current position.
                case TargetDisplayParameter.PropertyNames.Coordinates:
                    par.RelatedDisplayRect.Left = defaultRect.X;
                    par.RelatedDisplayRect.Top  = defaultRect.Y;
                break;

                case TargetDisplayParameter.PropertyNames.AnalogueClockFormat:
                    (par.RelatedDisplayRect as AnalogueClock).Format = (par.RelatedDisplayRect as AnalogueClock).DefaultFormat[forWichOrientation];
                break;

                case TargetDisplayParameter.PropertyNames.AnalogueClockStyle:
                    (par.RelatedDisplayRect as AnalogueClock).StyleName   = (par.RelatedDisplayRect as AnalogueClock).DefaultStyle[forWichOrientation];
                break;

                case TargetDisplayParameter.PropertyNames.VideoFormat:
                    (par.RelatedDisplayRect as PlayListDisplayRect).Format = (par.RelatedDisplayRect as PlayListDisplayRect).DefaultFormat[forWichOrientation];
                break;

                case TargetDisplayParameter.PropertyNames.MediaFile:
                    // Playlist media defaults are per slot: par.Index picks both the default file
                    // and the slot it is written back into.
                    string media = (par.RelatedDisplayRect as PlayListDisplayRect).DefaultMediaFile(forWichOrientation, par.Index);
                    (par.RelatedDisplayRect as PlayListDisplayRect).SetMediaFile(media, par.Index);
                break;

                case TargetDisplayParameter.PropertyNames.Width:
                case TargetDisplayParameter.PropertyNames.Height:
                case TargetDisplayParameter.PropertyNames.Image:
                    // read only
                break;
            }
        }

        /// <summary>
        /// Puts every rect of m_DisplayRects back on its default rectangle for the given
        /// orientation and resets its drawing limits. Text rects also get their default font and
        /// alignment, but only when a default font exists for that orientation; otherwise both font
        /// and alignment stay as they were.
        /// </summary>
        public void     SetDefaultRects(int forWichOrientation)
        {
            // The limits span the whole display, from (0,0) with size DISPLAY_WIDTH by
            // DISPLAY_HEIGHT.
            Rectangle       limits = new Rectangle(0, 0, Global.DISPLAY_WIDTH, Global.DISPLAY_HEIGHT);
            foreach (DisplayRect rect in m_DisplayRects)
            {
                rect.DisplayRect = rect.get_DefaultRect(forWichOrientation);

                if (rect is TextDisplayRect)
                {
                    TextDisplayRect tdr = rect as TextDisplayRect;
                    if (tdr.get_DefaultFontStyle(forWichOrientation) != null)
                    {
                        tdr.FontStyle = tdr.get_DefaultFontStyle(forWichOrientation);
                        tdr.TextAlignment = tdr.get_DefaultTextAlignment(forWichOrientation);
                    }
                }

                // Limits of a BackgroundImageDisplayRect are left unchanged. On any resolution
                // other than TFT28P, every other rect gets full-display limits. On TFT28P only the
                // LiftDir item differs: it takes the device's LiftDirLimits.
                if (!(rect is BackgroundImageDisplayRect))
                {
                    if (Properties.Settings.Default.Resolution != "TFT28P")
                        rect.Limits = limits;
                    else if (rect.ItemName != DisplayItem.LiftDir)
                        rect.Limits = limits;
                    else
                        rect.Limits = Devices.TFT28.LiftDirLimits;
                }
            }
        }

        /// <summary>
        /// Loads the stock horizontal splash and default user background images from
        /// StartupBkImgPath; SetDefaultOptionsV does the same with the constants ending in _90.
        /// Each rect is skipped when null, and the default user background is set only when
        /// m_fileSectionPrefix is empty.
        /// </summary>
        public void     SetDefaultOptionsH()
        {
            if (m_SplashScreen != null)
                m_SplashScreen.set_Image(0, string.Format(@"{0}{1}", Global.StartupBkImgPath, Global.DEFAULT_SPLASH_SCREEN_IMAGE));
            if (m_DefaultUserBkGndImage != null && m_fileSectionPrefix == "")
                m_DefaultUserBkGndImage.set_Image(0, string.Format(@"{0}{1}", Global.StartupBkImgPath, Global.DEFAULT_DEFAULT_USER_BK_IMAGE));
        }

        public void     SetDefaultOptionsV()
        {
            if (m_SplashScreen != null)
                m_SplashScreen.set_Image(0, string.Format(@"{0}{1}", Global.StartupBkImgPath, Global.DEFAULT_SPLASH_SCREEN_IMAGE_90));
            if (m_DefaultUserBkGndImage != null && m_fileSectionPrefix == "")
                m_DefaultUserBkGndImage.set_Image(0, string.Format(@"{0}{1}", Global.StartupBkImgPath, Global.DEFAULT_DEFAULT_USER_BK_IMAGE_90));
        }

        /// <summary>
        /// Calls BackupValue on each direct Details row of the selected rect's parameter; nested
        /// rows are not backed up. First throws when no parameter matches m_SelectedRect, and the
        /// catch turns that into a no-op.
        /// </summary>
        public void     BackupSelectedRectGridItemsValues()
        {
            try
            {
                m_TargetDisplayParameters.First(p => p.RelatedDisplayRect == m_SelectedRect).Details.ForEach(p =>
                {
                    p.BackupValue();
                });
            }
            catch { }
        }

        /// <summary>
        /// Refreshes the rows of every rect, not only the selected one, by handing each parameter's
        /// rect to the rect overload. Parameters without a rect are skipped.
        /// </summary>
        public void     RefreshGridItems()
        {
            // :hack: quick and dirty way for refreshing NOT this visible grid properties parameters
            foreach (TargetDisplayParameter par in m_TargetDisplayParameters)
                if (par.RelatedDisplayRect != null)
                    RefreshSelectedRectGridItems(par.RelatedDisplayRect);
        }

        /// <summary>
        /// Assigns the "{REFRESH}" marker to Value on each row of the selected rect and on one
        /// nested level of Details. The two flags apply only to that one assignment and are put
        /// back to false right after, so later edits run with the normal change check. Any
        /// exception, such as no parameter for m_SelectedRect, stops the pass where it is and is
        /// discarded.
        /// </summary>
        public void     RefreshSelectedRectGridItems(bool skipValuesChangedCheck = false, bool forceValuesChangedCheck = false)
        {
            try
            {
                List<TargetDisplayParameter>    selectedDetails = m_TargetDisplayParameters.First(p => p.RelatedDisplayRect == m_SelectedRect).Details;
                selectedDetails.ForEach(p =>
                {
                    p.SkipValueChangedCheck = skipValuesChangedCheck;
                    p.ForceValueChangedCheck = forceValuesChangedCheck;
                    p.Value = "{REFRESH}";
                    p.SkipValueChangedCheck = false;
                    p.ForceValueChangedCheck = false;

                    if (p.Details != null)
                        p.Details.ForEach(t =>
                        {
                            t.SkipValueChangedCheck = skipValuesChangedCheck;
                            t.ForceValueChangedCheck = forceValuesChangedCheck;
                            t.Value = "{REFRESH}";
                            t.SkipValueChangedCheck = false;
                            t.ForceValueChangedCheck = false;
                        });
                });
            }
            catch (Exception ex) { string ss = ex.Message; }
        }

        /// <summary>
        /// Same marker pass for any given rect, without the change-check flags. The combo handler
        /// and the scrolling constraints below call it after a value changes.
        /// </summary>
        public void     RefreshSelectedRectGridItems(DisplayRect rect)
        {
            try
            {
                m_TargetDisplayParameters.First(p => p.RelatedDisplayRect == rect).Details.ForEach(p =>
                {
                    p.Value = "{REFRESH}";
                    if (p.Details != null)
                        p.Details.ForEach(t => t.Value = "{REFRESH}");
                });
            }
            catch { }
        }

        /// <summary>
        /// Syncs grid selection with m_SelectedRect. Rows of other rects are deselected. Each
        /// parameter of the selected rect has its field group expanded and its row selected; with
        /// selectOnly false, the row is also scrolled into view and expanded. The parent window
        /// then switches its animation to that rect. Column widths are refitted once the loop ends.
        /// </summary>
        public void     BringIntoViewSelectRectGridItem(bool selectOnly)
        {
            foreach (TargetDisplayParameter par in m_TargetDisplayParameters)
            {
                if (par.RelatedDisplayRect != m_SelectedRect)
                {
                    par.RelatedGridRow.IsSelected = false;
                    continue;
                }

                if (par.ParentFieldGroup != null)
                    par.ParentFieldGroup.Expand();

                par.RelatedGridRow.IsSelected = true;
                if (!selectOnly)
                {
                    par.RelatedGridRow.BringIntoView();
                    par.Expand();
                }

                // also switch to animation
                m_Parent.SwitchAnimationTo(par.RelatedDisplayRect);
            }
            FitGridsWidth();
        }

        /// <summary>
        /// Sizes grid columns from the main editor layout. The icon and value columns are fixed at
        /// 32 and 48. The description column takes the third layout column's actual width minus
        /// 106, so a 400-unit column gives 294. Headers then copy the actual widths into their
        /// columns 0, 2 and 4. Returns early if m_Parent is null or either step throws, for example
        /// when the layout grid has fewer than three columns.
        /// </summary>
        public void     FitGridsWidth()
        {
            if (m_Parent == null)
                return;

            // resize columns according to main editor layout grid // :grmbl:
            try
            {
                gridPropsIconColumn.Width        = 32d;
                gridPropsDescriptionColumn.Width = m_Parent.tabMainEditorLayoutGrid.ColumnDefinitions[2].ActualWidth - 106d;
                gridPropsValueColumn.Width       = 48d;
            }
            catch   { return; }

            try
            {
                gridPropsColumnHeaders.ColumnDefinitions[0].Width = new GridLength(gridPropsIconColumn.ActualWidth);
                gridPropsColumnHeaders.ColumnDefinitions[2].Width = new GridLength(gridPropsDescriptionColumn.ActualWidth);
                gridPropsColumnHeaders.ColumnDefinitions[4].Width = new GridLength(gridPropsValueColumn.ActualWidth);
            }
            catch   { return; }

            try
            {
                // Nested detail grids fill their container. Each first-level grid gets
                // gridProperties' actual width minus 15, and its third column takes what remains
                // after 3 units and the first two columns. For example, 500 gives a 485 grid; with
                // columns of 32 and 200, the third is 485 - 3 - 232 = 250. Second-level grids
                // repeat this from the first-level grid's actual width, and any grid that is
                // gridProperties itself is skipped.
                foreach (TargetDisplayParameter par in m_TargetDisplayParameters)
                {
                    if (par.Details != null && par.Details.Count > 0 && par.Details[0].RelatedGrid != null && par.Details[0].RelatedGrid != gridProperties)
                    {
                        try
                        {
                            par.Details[0].RelatedGrid.Width = gridProperties.ActualWidth - 15d;
                            par.Details[0].RelatedGrid.Columns[2].Width = par.Details[0].RelatedGrid.Width - 3 - (par.Details[0].RelatedGrid.Columns[0].ActualWidth + par.Details[0].RelatedGrid.Columns[1].ActualWidth);
                        }
                        catch   { }

                        foreach (TargetDisplayParameter tPar in par.Details)
                        {
                            if (tPar.Details != null && tPar.Details.Count > 0 && tPar.Details[0].RelatedGrid != null && tPar.Details[0].RelatedGrid != gridProperties)
                            {
                                try
                                {
                                    tPar.Details[0].RelatedGrid.Width = par.Details[0].RelatedGrid.ActualWidth - 15d;
                                    tPar.Details[0].RelatedGrid.Columns[2].Width = tPar.Details[0].RelatedGrid.Width - 3 - (tPar.Details[0].RelatedGrid.Columns[0].ActualWidth + tPar.Details[0].RelatedGrid.Columns[1].ActualWidth);
                                }
                                catch   { }
                            }
                        }
                    }
                }
            }
            catch   { }
        }

        /// <summary>
        /// Flips Used on the selected rect and records a single undo step for it. IsRestoringAction
        /// stays true while the row is refreshed and the display redrawn, so any handler below that
        /// checks the flag and runs meanwhile skips its own undo step. When the parameter has no
        /// rect, nothing is flipped and no undo step is stored, but the refresh and redraw still
        /// happen.
        /// </summary>
        public void     ToggleSelectedRectIsUsed()
        {
            TargetDisplayParameter par = SelectedParameterFromRect;
            if (par == null)
                return;

            string      previousValue = null;
            if (par.RelatedDisplayRect != null)
            {
                previousValue = par.RelatedDisplayRect.Used.ToString();
                par.RelatedDisplayRect.Used = !par.RelatedDisplayRect.Used;
            }
            Global.AppMainWindow.IsRestoringAction = true;
            par.IsEditingFromDataGrid = false;
            par.Value = "{REFRESH}";
            DrawDisplay();
            Global.AppMainWindow.IsRestoringAction = false;
            if (previousValue != null)
            {
                // m_SomeValueChanged runs before the undo entry is stored; previousValue is the
                // Used state before the flip, as a bool string.
                m_SomeValueChanged(par);
                Global.AppMainWindow.UndoRedoBackupAction(par, previousValue);
            }
        }

        /// <summary>
        /// Selects one row of the selected rect by property name and starts working on it. A
        /// negative index takes the first row with that name; otherwise Index must match as well.
        /// With no match, or no selected parameter, it returns without redrawing. Text and
        /// multiline rows open the in-cell editor, double-click rows run ChangeDoubleClickProperty,
        /// and other types are only selected; DrawDisplay runs for every row found.
        /// </summary>
        public void     ChangeSelectedRectProperty(TargetDisplayParameter.PropertyNames propName, int index)
        {
            TargetDisplayParameter par = SelectedParameterFromRect;
            if (par == null) return;
            if (index < 0)
            {
                try
                {
                    par = par.Details.First(p => p.PropertyName == propName);
                }
                catch   { return; }
            }
            else
            {
                try
                {
                    par = par.Details.First(p => p.PropertyName == propName && p.Index == index);
                }
                catch { return; }
            }

            par.RelatedGridRow.BringIntoView();
            par.RelatedGridRow.IsSelected = true;

            switch (par.PropertyType)
            {
                case TargetDisplayParameter.PropertyTypes.Text:
                case TargetDisplayParameter.PropertyTypes.TextMultiLine:
                    BeginModifyTextProperty(par);
                    break;

                case TargetDisplayParameter.PropertyTypes.DoubleClick:
                    ChangeDoubleClickProperty(par, par.RelatedGridRow);
                    break;
            }
            DrawDisplay();
        }

        /// <summary>
        /// Starts in-cell editing of a row. It focuses the grid, makes the row's third column the
        /// current cell and calls BeginEdit, then focuses the TextBox found in that cell and
        /// selects its text. Rows without a grid are skipped. When no TextBox is found, editing
        /// still starts, but without focus.
        /// </summary>
        public void     BeginModifyTextProperty(TargetDisplayParameter par)
        {
            if (par.RelatedGrid == null)
                return;

            par.RelatedGrid.Focus();
            par.RelatedGridRow.BringIntoView();
            par.RelatedGridRow.IsSelected = true;

            par.RelatedGrid.CurrentCell = new System.Windows.Controls.DataGridCellInfo(par.RelatedGrid.Items[par.RelatedGridRow.GetIndex()], par.RelatedGrid.Columns[2]);
            par.RelatedGrid.BeginEdit();
            TextBox text = par.RelatedGrid.GetCell(par.RelatedGridRow, 2).GetVisualChild<TextBox>();
            if (text != null)
            {
                text.Focus();
                text.SelectAll();
            }
        }

        /// <summary>
        /// These handlers keep AcceptsReturn off by default, so Enter is not taken as a new line,
        /// and switch it on only briefly. On key down it turns on when the pressed key is a Shift
        /// key, or when Control is the only modifier. Modifiers must equal Control exactly, so
        /// Ctrl+Enter qualifies but Ctrl+Shift+Enter does not.
        /// </summary>
        private void    TextBoxMultiLine_KeyDown(object sender, KeyEventArgs e)
        {
            (sender as TextBox).AcceptsReturn = false;
            if (e.Key == Key.LeftShift || e.Key == Key.RightShift || e.KeyboardDevice.Modifiers == ModifierKeys.Control)
                if (e.IsDown)
                    (sender as TextBox).AcceptsReturn = true;
        }
        /// <summary>
        /// Releasing any key turns AcceptsReturn off again.
        /// </summary>
        private void    TextBoxMultiLine_KeyUp(object sender, KeyEventArgs e)
        {
            (sender as TextBox).AcceptsReturn = false;
        }
        /// <summary>
        /// A right-button release turns AcceptsReturn on; the next key up, text change or Copy
        /// command turns it off.
        /// </summary>
        private void    TextBoxMultiLine_MouseRightButtonUp(object sender, MouseButtonEventArgs e)
        {
            (sender as TextBox).AcceptsReturn = true;
        }
        /// <summary>
        /// Only the Copy command is checked; other commands leave AcceptsReturn as it is.
        /// </summary>
        private void    TextBoxMultiLine_PreviewExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            if (e.Command == ApplicationCommands.Copy)
                (sender as TextBox).AcceptsReturn = false;
        }
        private void    TextBoxMultiLine_TextChanged(object sender, TextChangedEventArgs e)
        {
            (sender as TextBox).AcceptsReturn = false;
        }

        /// <summary>
        /// While the text rect scrolls, the sibling UseGradient and UseShadow rows are set to
        /// "False" (bool.ToString), made read-only and greyed out. With scrolling None they become
        /// editable again with their normal colour, but keep their current value. Each sibling has
        /// its own try, so a missing row for one does not stop the other. The rect's rows are
        /// refreshed last.
        /// </summary>
        public void     ApplyTextScrollingConstraints(TargetDisplayParameter modifiedParam)
        {
            // if scrolling is active, cannot use gradient
            try
            {
                TargetDisplayParameter  par = modifiedParam.Parent.Details.First(p => p.PropertyName == TargetDisplayParameter.PropertyNames.UseGradient);
                if ((modifiedParam.RelatedDisplayRect as TextDisplayRect).Scrolling != TextDisplayRect.ScrollingTypes.None)
                {
                    par.Value = false.ToString();
                    par.IsReadOnly = true;
                    par.RelatedGridRow.Foreground = Global.GridDisabledRowForeBrush;
                }
                else
                {
                    par.IsReadOnly = false;
                    par.RelatedGridRow.Foreground = par.ParameterFontStyle.Color;
                }
            }
            catch   { }

            // if scrolling is active, cannot use shadow
            try
            {
                TargetDisplayParameter  par = modifiedParam.Parent.Details.First(p => p.PropertyName == TargetDisplayParameter.PropertyNames.UseShadow);
                if ((modifiedParam.RelatedDisplayRect as TextDisplayRect).Scrolling != TextDisplayRect.ScrollingTypes.None)
                {
                    par.Value = false.ToString();
                    par.IsReadOnly = true;
                    par.RelatedGridRow.Foreground = Global.GridDisabledRowForeBrush;
                }
                else
                {
                    par.IsReadOnly = false;
                    par.RelatedGridRow.Foreground = par.ParameterFontStyle.Color;
                }
            }
            catch   { }
            RefreshSelectedRectGridItems(modifiedParam.RelatedDisplayRect);
        }

        /// <summary>
        /// The preview-text row with Index 1 is made read-only when this parameter's value parses
        /// as false and editable when it parses as true, with a matching row colour. A missing row,
        /// or a value bool.Parse rejects, leaves that row unchanged.
        /// </summary>
        public void     ApplyTwoStateEnabledContraints(TargetDisplayParameter par)
        {
            // enable/disable preview text for imaged items
            try
            {
                TargetDisplayParameter  pt = par.Parent.Details.First(p => p.PropertyName == TargetDisplayParameter.PropertyNames.PreviewText && p.Index == 1);
                if (pt != null)
                {
                    pt.IsReadOnly = !bool.Parse(par.Value);
                    pt.RelatedGridRow.Foreground = pt.IsReadOnly ? Global.GridDisabledRowForeBrush : Global.GridEnabledRowForeBrush;
                }
            }
            catch   { }
        }

        /// <summary>
        /// Writes the combo's new item into the parameter and commits the grid edit, then applies a
        /// follow-up by property. DateStyleUseAngloFmt reloads the DateStyle sibling's combo
        /// values, Scrolling applies the gradient and shadow constraints, and TwoStateEnabled
        /// applies the preview-text constraint. The previous value is the first removed item; when
        /// there is none, as on a first selection, no undo step is recorded.
        /// </summary>
        private void    gridPropsCombo_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            string                          previousValue = e.RemovedItems.Count > 0 ? e.RemovedItems[0] as string : null;
            TargetDisplayParameter          par = (sender as ComboBox).DataContext as TargetDisplayParameter;
            if (par != null)
            {
                par.Value = (sender as ComboBox).SelectedItem.ToString();
                par.RelatedGrid.CommitEdit();

                if (par.PropertyName == TargetDisplayParameter.PropertyNames.DateStyleUseAngloFmt)
                {
                    try
                    {
                        par.Parent.Details.First(p => p.PropertyName == TargetDisplayParameter.PropertyNames.DateStyle).UpdateComboValues();
                    }
                    catch   { }
                }
                else
                if (par.PropertyName == TargetDisplayParameter.PropertyNames.Scrolling)
                {
                    ApplyTextScrollingConstraints(par);
                }
                else
                if (par.PropertyName == TargetDisplayParameter.PropertyNames.TwoStateEnabled)
                {
                    ApplyTwoStateEnabledContraints(par);
                }

                // update thumb panel
                RefreshSelectedRectGridItems(par.RelatedDisplayRect);
            }
            DrawDisplay();
            if (!Global.AppMainWindow.IsRestoringAction && previousValue != null)
                Global.AppMainWindow.UndoRedoBackupAction(par, previousValue);
        }

        /// <summary>
        /// Keeps the previous Used value, sets Value to "true" and commits the edit, resyncing the
        /// playlist buttons when the rect is the playlist. With a CLR major version of 4 or later
        /// the previous value is the current Value; otherwise it is the parameter's BackuppedValue.
        /// </summary>
        private void    gridPropsUsedCheckBox_Checked(object sender, RoutedEventArgs e)
        {
            // when a lot of grid rows are generated the Checked event is triggered even if setting Checked to false ?!?
            if (!(sender as CheckBox).IsLoaded)
                return;

            string                            previousValue = null;
            TargetDisplayParameter            par = (sender as CheckBox).DataContext as TargetDisplayParameter;
            if (par != null && par.PropertyName == TargetDisplayParameter.PropertyNames.Used)
            {
                if (Environment.Version.Major >= 4)
                    previousValue = par.Value;
                else
                    previousValue = par.BackuppedValue;
                par.Value = "true";
                par.RelatedGrid.CommitEdit();
                if (par.RelatedDisplayRect.ItemName == DisplayItem.PlayList)
                    m_Parent.SynchPlaylistControlButtons();
            }
            DrawDisplay();
            if (!Global.AppMainWindow.IsRestoringAction && previousValue != null)
                Global.AppMainWindow.UndoRedoBackupAction(par, previousValue);
        }

        /// <summary>
        /// Mirrors the Checked handler but writes "false". For the playlist it also runs the
        /// stop-playlist click handler and disables the start button.
        /// </summary>
        private void    gridPropsUsedCheckBox_Unchecked(object sender, RoutedEventArgs e)
        {
            // when a lot of grid rows are generated the Checked event is triggered even if setting Checked to false ?!?
            if (!(sender as CheckBox).IsLoaded)
                return;

            string                            previousValue = null;
            TargetDisplayParameter            par = (sender as CheckBox).DataContext as TargetDisplayParameter;
            if (par != null && par.PropertyName == TargetDisplayParameter.PropertyNames.Used)
            {
                if (Environment.Version.Major >= 4)
                    previousValue = par.Value;
                else
                    previousValue = par.BackuppedValue;
                par.Value = "false";
                par.RelatedGrid.CommitEdit();
                if (par.RelatedDisplayRect.ItemName == DisplayItem.PlayList)
                {
                    Global.AppMainWindow.btnStopPlayList_Click(null, null);
                    Global.AppMainWindow.btnStartPlayList.IsEnabled = false;
                }
            }
            DrawDisplay();
            if (!Global.AppMainWindow.IsRestoringAction && previousValue != null)
                Global.AppMainWindow.UndoRedoBackupAction(par, previousValue);
        }
        #endregion
    }
}
