/*
 * Toolbar and menu handlers of the main window, acting on whichever screen m_SelectedScreen points
 * to. One rect per screen, held in AnimatingRect, is animated by m_Timer: StopAnimation and
 * SwitchAnimationTo decide which rect that is, and each tick of m_Timer_Tick advances it and
 * repaints only its area of picImage. SynchToolbarButtons rebuilds the toolbar's enabled and
 * checked states from the selected parameter, and the lock toggle handlers call it again after
 * changing a rect. The remaining handlers start and stop the playlist and the WAV preview, add,
 * remove, rename, move, align and reset fields, and collapse the parameter tree. Button enabled
 * states double as state flags: btnStartAnimation.IsEnabled marks that no animation is running,
 * and btnStartAudio.Tag may hold the playback timer.
 */
namespace TFTDisplayEditor_7_inches
{
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using System.IO;
    using System.IO.Compression;
    using System.Linq;
    using System.Text;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Forms;
    using System.Windows.Media.Imaging;
    using System.Windows.Threading;
    using Microsoft.Win32;
    using TFTDisplayEditor_7_inches.Audio;
    using TFTDisplayEditor_7_inches.DisplayRects.Image;
    using TFTDisplayEditor_7_inches.DisplayRects.Text;
    using TFTDisplayEditor_7_inches.Properties;
    using LordaLia.Audio.WaveLib.WavFile;
    using LordaLia.Drawing.DisplayRects;
    using LordaLia.Wpf.Controls;

    public partial class MainWindow : Window
    {
        #region methods

        /// <summary>
        /// Stops displays animation.
        /// </summary>
        /// <param name="fromUser">True, if user clicked the STOP button. False, if the method has been executed for a programmatically reason.</param>
        private void StopAnimation(bool fromUser = true)
        {
            // Without a selected screen or an animating rect there is nothing to stop, so the
            // timer and the buttons are left as they are.
            if (this.m_SelectedScreen == null || this.m_SelectedScreen.AnimatingRect == null)
            {
                return;
            }

            // Each animatable rect type has its own stop call; any other type falls through and
            // only the timer is stopped.
            if (this.m_SelectedScreen.AnimatingRect is AnimatedImageDisplayRect)
            {
                (this.m_SelectedScreen.AnimatingRect as AnimatedImageDisplayRect).StopAnimation();
            }
            else if (this.m_SelectedScreen.AnimatingRect is TextDisplayRect)
            {
                (this.m_SelectedScreen.AnimatingRect as TextDisplayRect).StopScrollingAnimation();
            }
            else if (this.m_SelectedScreen.AnimatingRect is AnalogueClock)
            {
                (this.m_SelectedScreen.AnimatingRect as AnalogueClock).EnableAnimation(false);
            }

            // The tick handler is detached before the reference is dropped, so a stopped timer no
            // longer holds this window's handler and cannot fire it again.
            if (this.m_Timer != null)
            {
                this.m_Timer.Stop();
                this.m_Timer.Tick -= this.m_Timer_Tick;
                this.m_Timer = null;
            }

            // Programmatic stops, such as the one SwitchAnimationTo makes just before a restart,
            // leave the buttons alone so the Stop button stays enabled throughout the switch.
            if (fromUser)
            {
                this.btnStopAnimation.IsEnabled = false;
                // Start is re-enabled only on the first tab, so on any other tab both animation
                // buttons end up disabled.
                if (this.tabMain.SelectedIndex == 0)
                {
                    this.btnStartAnimation.IsEnabled = true;
                }
            }

            // not render while loading a project
            if (!this.m_bLoadingProject)
            {
                // A full redraw after stopping, so the rect is painted again by the normal display
                // path instead of by the tick handler.
                this.m_SelectedScreen.DrawDisplay();
            }
        }

        /// <summary>
        /// Handles the frames animation
        /// </summary>
        /// <param name="sender">The timer that handles the animation events.</param>
        /// <param name="e">The event arguments</param>
        private void m_Timer_Tick(object sender, EventArgs e)
        {
            // The timer can still tick after the selection changes or the animating rect is
            // cleared, so both are checked on every tick.
            if (this.m_SelectedScreen == null || this.m_SelectedScreen.AnimatingRect == null)
            {
                return;
            }

            // Rectangle is a value type, so the offsets below change only this local copy and
            // never the rect's own ViewRect.
            Rectangle dirtyRect = this.m_SelectedScreen.AnimatingRect.ViewRect;
            // With rulers shown the drawing is shifted by the ruler size on both axes; for example
            // a ViewRect at (10, 20) with RulerSize 30 is invalidated at (40, 50).
            if (Initialization.EnableMillimiteredRulers)
            {
                dirtyRect.X += Global.RulerSize;
                dirtyRect.Y += Global.RulerSize;
            }

            // Each branch advances the rect by one step and invalidates only its area, so one tick
            // never repaints the whole picture.
            if (this.m_SelectedScreen.AnimatingRect is AnimatedImageDisplayRect)
            {
                (this.m_SelectedScreen.AnimatingRect as AnimatedImageDisplayRect).MoveNextFrame();
                this.picImage.Invalidate(dirtyRect);
            }
            else if (this.m_SelectedScreen.AnimatingRect is TextDisplayRect)
            {
                var displayRect = this.m_SelectedScreen.AnimatingRect as TextDisplayRect;
                if (displayRect.Scrolling == TextDisplayRect.ScrollingTypes.Vertical)
                {
                    // Vertical scrolling moves the text 2 pixels up per tick.
                    displayRect.Scroll(0, -2);
                }
                else if (displayRect.Scrolling == TextDisplayRect.ScrollingTypes.Horizontal)
                {
                    // Horizontal scrolling moves the text 5 pixels left per tick, so it runs
                    // faster than vertical scrolling.
                    displayRect.Scroll(-5, 0);
                }

                // Two-state texts also swap between their two texts, counting timer ticks; the
                // counter is shared and is reset only when a swap happens.
                if (this.m_SelectedScreen.AnimatingRect is GenericTwoStateText)
                {
                    GenericTwoStateText textDisplay = this.m_SelectedScreen.AnimatingRect as GenericTwoStateText;
                    this.m_TimerTicksCounter++;
                    // The swap period in ticks is 10000 divided by ScrollingSpeed, truncated; for
                    // example a speed of 50 gives 200 ticks and a speed of 30 gives 333.
                    if (textDisplay.IsTwoStateEnabled && this.m_TimerTicksCounter >= (int)(10000d / textDisplay.ScrollingSpeed))
                    {
                        // SelectedText flips between 0 and 1; any other value becomes 0.
                        textDisplay.SelectedText = textDisplay.SelectedText == 0 ? 1 : 0;
                        this.m_TimerTicksCounter = 0;
                    }
                }

                this.picImage.Invalidate(dirtyRect);
            }
            else if (this.m_SelectedScreen.AnimatingRect is AnalogueClock)
            {
                (this.m_SelectedScreen.AnimatingRect as AnalogueClock).MoveNextFrame();
                this.picImage.Invalidate(dirtyRect);
            }
        }

        /// <summary>
        /// Dynamically changes the animation speed, according to its GUI control in MainWindow
        /// </summary>
        public void ChangeAnimationSpeed()
        {
            // Only an animated image rect has a frame speed applied here; clocks and scrolling
            // texts keep the current interval.
            if (this.m_SelectedScreen == null)
            {
                return;
            }

            if (this.m_SelectedScreen.AnimatingRect == null || !(this.m_SelectedScreen.AnimatingRect is AnimatedImageDisplayRect))
            {
                return;
            }

            AnimatedImageDisplayRect texture = this.m_SelectedScreen.AnimatingRect as AnimatedImageDisplayRect;
            // The interval is changed only while that image is animating and a timer exists, so an
            // idle rect is unaffected until animation starts.
            if (texture.IsAnimationOn)
            {
                if (this.m_Timer != null)
                {
                    // AnimationSpeed is read as milliseconds per frame; for example 100 gives a
                    // 100 ms interval, about ten frames per second.
                    this.m_Timer.Interval = new TimeSpan(0, 0, 0, 0, texture.AnimationSpeed);
                }
            }
        }

        /// <summary>
        /// Switches the animation to the specified DisplayRect.
        /// </summary>
        /// <param name="rect">Destination DisplayRect to animate.</param>
        public void SwitchAnimationTo(DisplayRect rect)
        {
            // if no animation on, just select the specified rect for future animation
            if (this.btnStartAnimation.IsEnabled)
            {
                // if selected rect can animate
                if (rect is AnimatedImageDisplayRect || rect is AnalogueClock || (rect is TextDisplayRect && (rect as TextDisplayRect).Scrolling != TextDisplayRect.ScrollingTypes.None))
                {
                    // While idle, an animatable rect only becomes the screen's AnimatingRect;
                    // nothing starts until the user presses Start.
                    this.m_SelectedScreen.AnimatingRect = rect;
                }
                else
                {
                    // A rect that cannot animate leaves the screen's LiftDirRect as the default
                    // animation target.
                    this.m_SelectedScreen.AnimatingRect = this.m_SelectedScreen.LiftDirRect;
                }

                // Returning here skips the redraw at the end, since no animation is running.
                return;
            }

            // if animation is in progress
            if (rect is AnimatedImageDisplayRect)
            {
                var tmp = rect as AnimatedImageDisplayRect;
                // An animated image takes over only if it has frames for its current direction;
                // otherwise the running animation continues on the previous rect.
                if ((tmp.AnimationDirection == AnimatedImageDisplayRect.LiftAnimationDirection.Up && tmp.NumFramesUp > 0) || (tmp.AnimationDirection == AnimatedImageDisplayRect.LiftAnimationDirection.Down && tmp.NumFramesDown > 0))
                {
                    // Stopping and starting with false keeps the toolbar buttons unchanged while
                    // the timer is rebuilt for the new rect.
                    this.StopAnimation(false);
                    this.m_SelectedScreen.AnimatingRect = rect as AnimatedImageDisplayRect;
                    this.StartAnimation(false);
                }
            }
            else if (rect is TextDisplayRect)
            {
                var tmp = rect as TextDisplayRect;
                // A text takes over if it scrolls or if it is a two-state text with swapping
                // enabled, even when it does not scroll.
                if (tmp.Scrolling != TextDisplayRect.ScrollingTypes.None || (tmp is GenericTwoStateText && (tmp as GenericTwoStateText).IsTwoStateEnabled))
                {
                    this.StopAnimation(false);
                    this.m_SelectedScreen.AnimatingRect = rect as TextDisplayRect;
                    this.StartAnimation(false);
                }
            }
            else if (rect is AnalogueClock)
            {
                // Analogue clocks always take over, with no frame or mode check.
                this.StopAnimation(false);
                this.m_SelectedScreen.AnimatingRect = rect as AnalogueClock;
                this.StartAnimation(false);
            }

            // Runs in every non-idle case, including when the rect was rejected and AnimatingRect
            // still holds the previous rect.
            this.m_SelectedScreen.DrawDisplayWithout(this.m_SelectedScreen.AnimatingRect);
        }

        private void btnChangeLanguage_Click(object sender, RoutedEventArgs e)
        {
            // The language choice is applied in order: reload the string table first, then refresh
            // the window texts and the context menu descriptions from it.
            Global.ShowSelectLanguage();
            Global.ReloadStrings();
            this.UpdateStrings();
            this.UpdateContextMenuDescriptions();
        }

        private void btnChangeConsolleFont_Click(object sender, RoutedEventArgs e)
        {
            FontDialog dialog = new FontDialog();
            dialog.FontMustExist = true;
            dialog.Font = Global.ConsolleText.FontStyle;
            // Equal minimum and maximum restrict the dialog to size 18 only, so a face and style
            // can change but the size cannot.
            dialog.MinSize = 18;
            dialog.MaxSize = 18;
            if (dialog.ShowDialog() == System.Windows.Forms.DialogResult.OK)
            {
                Global.ConsolleText.FontStyle = dialog.Font;
            }
        }

        private void btnToggleViewHiddenProps_Click(object sender, RoutedEventArgs e)
        {
            // The menu item's checked state is stored in the settings and then applied from the
            // settings value.
            Settings.Default.ShowHiddenParams = this.mnuItemOptionsViewHiddenProps.IsChecked;

            // Both the main and the emergency screen are updated, whichever one is selected, so
            // switching screens later shows the same visibility.
            if (groupMainScreen.TargetDisplayParameters != null)
            {
                foreach (TargetDisplayParameter prop in groupMainScreen.TargetDisplayParameters)
                {
                    prop.SynchIsShown(Settings.Default.ShowHiddenParams);
                }
            }

            if (groupEmergencyScreen.TargetDisplayParameters != null)
            {
                foreach (TargetDisplayParameter prop in groupEmergencyScreen.TargetDisplayParameters)
                {
                    prop.SynchIsShown(Settings.Default.ShowHiddenParams);
                }
            }
        }

        private void btnStartPlayList_Click(object sender, RoutedEventArgs e)
        {
            if (this.m_SelectedScreen != null && this.m_SelectedScreen.PlayList != null)
            {
                // A negative index, meaning nothing is selected, is moved to 0 so playback starts
                // from the first item.
                if (this.m_SelectedScreen.PlayList.SelectedImage < 0)
                {
                    this.m_SelectedScreen.PlayList.SelectedImage = 0;
                }

                // Exceptions are swallowed and the buttons below flip anyway, so Stop is enabled
                // even when playback failed to start.
                try
                {
                    this.m_SelectedScreen.PlayList.PlaySelectedMediaFile(this.picImage);
                }
                catch
                {
                    // failed to start show, maybe because of no image in the playlist
                }

                this.btnStartPlayList.IsEnabled = false;
                this.btnStopPlayList.IsEnabled = true;
            }
        }

        public void btnStopPlayList_Click(object sender, RoutedEventArgs e)
        {
            if (this.m_SelectedScreen != null && this.m_SelectedScreen.PlayList != null)
            {
                // The button updates are inside the try, so if Stop throws, both buttons keep
                // their previous state.
                try
                {
                    this.m_SelectedScreen.PlayList.Stop();

                    // Start is offered again only when there is something to play.
                    if (!this.m_SelectedScreen.PlayList.isEmpty)
                    {
                        this.btnStartPlayList.IsEnabled = true;
                    }

                    this.btnStopPlayList.IsEnabled = false;
                }
                catch
                {
                    // failed to stop all timers; they must not have been started;
                }
            }
        }

        private void btnStartAudio_Click(object sender, RoutedEventArgs e)
        {
            // Any previous playback and its timer are stopped first, so only one preview plays at
            // a time and the buttons start from a known state.
            this.btnStopAudio_Click(null, null);

            // A missing or empty path disables Start, and it stays disabled until something
            // enables it again.
            if (this.m_SelectedFileAudioPath == string.Empty || !File.Exists(this.m_SelectedFileAudioPath))
            {
                this.btnStartAudio.IsEnabled = false;
                return;
            }

            int length = 0;
            WAVFile audio = new WAVFile();

            try
            {
                audio.Open(this.m_SelectedFileAudioPath, WAVFile.WAVFileMode.READ);
                // The duration in whole seconds is rounded up; for example 441000 data bytes at
                // 176400 bytes per second is 2.5 s, which becomes 3.
                length = (int)Math.Ceiling((double)audio.DataSizeBytes / audio.BytesPerSec);

                audio.Close();
            }
            catch (Exception)
            {
                audio.Close();

                // When the header cannot be read, a one-second duration is used instead of zero.
                length = 1; // solve the label disappear when no data
            }

            try
            {
                // The duration is passed in milliseconds together with btnStopAudio_Click, which
                // the helper receives as its callback.
                AudioUtilities.PlayWave(this.btnStartAudio, this.btnStopAudio_Click, length * 1000, AudioUtilities.OpenWaveFile(this.m_SelectedFileAudioPath));
                this.btnStopAudio.IsEnabled = true;
            }
            catch (Exception ex)
            {
                System.Windows.MessageBox.Show(ex.Message, Global.AppTitle, MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        private void btnStopAudio_Click(object sender, RoutedEventArgs e)
        {
            // btnStartAudio.Tag may hold a DispatcherTimer; it is stopped and cleared so it cannot
            // fire after this manual stop.
            if (this.btnStartAudio.Tag is DispatcherTimer)
            {
                (this.btnStartAudio.Tag as DispatcherTimer).Stop();
                this.btnStartAudio.Tag = null;
            }

            // Playback is stopped before the wave file is closed.
            AudioUtilities.StopWave();
            AudioUtilities.CloseWaveFile();
            this.btnStartAudio.IsEnabled = true;
            this.btnStopAudio.IsEnabled = false;
            // The status bar goes back to showing the selected file's path; Refresh is called
            // right after the text is set.
            this.statusLabel.Text = this.m_SelectedFileAudioPath;
            this.statusLabel.Refresh();
        }

        /// <summary>
        /// Synchronizes MainToolbar's buttons state according to target display parameter.
        /// </summary>
        /// <param name="selectedParameter">The <see cref="TargetDisplayParameter"/> to select from.</param>
        private void SynchToolbarButtons(TargetDisplayParameter selectedParameter)
        {
            // All selection-dependent buttons start disabled, and each rule below only enables
            // them, so a null selection leaves every one of them off.
            this.btnRenameRect.IsEnabled = false;
            this.btnRemoveRect.IsEnabled = false;
            this.btnResetValue.IsEnabled = false;
            this.btnLockRectAutoSize.IsEnabled = false;
            this.btnLockImageAutoSize.IsEnabled = false;
            this.btnMoveFieldUp.IsEnabled = false;
            this.btnMoveFieldDown.IsEnabled = false;

            // early exit
            if (selectedParameter == null)
            {
                return;
            }

            // enable reset value
            if (!selectedParameter.IsReadOnly || selectedParameter.PropertyName == TargetDisplayParameter.PropertyNames.Coordinates)
            {
                // A read-only parameter qualifies for reset only when it is the Coordinates entry.
                this.btnResetValue.IsEnabled = true;
            }

            DisplayRect selectedRect = selectedParameter.RelatedDisplayRect;

            // enable remove of custom added item
            if (selectedParameter.BaseParameter.IsCustom)
            {
                // Custom fields can be renamed as well as removed.
                this.btnRenameRect.IsEnabled = true;
                this.btnRemoveRect.IsEnabled = true;
            }
            else if (selectedRect is LiftState)
            {
                // Built-in lift-state rects can be removed, except with the TFT28P resolution.
                if (Settings.Default.Resolution != "TFT28P")
                {
                    this.btnRemoveRect.IsEnabled = true;
                }
            }

            // enable lock auto size buttons
            this.btnLockRectAutoSize.Tag = selectedParameter;
            // The parameter is stored in both lock buttons' Tag before IsChecked changes, so any
            // Checked or Unchecked handler triggered by that change acts on this parameter.
            this.btnLockImageAutoSize.Tag = selectedParameter;
            if (selectedParameter.RelatedDisplayRect != null)
            {
                // The checked state, icon and tooltip all follow the rect's PreventAutoSize flag;
                // the tooltip names the action a click would take.
                if (selectedParameter.RelatedDisplayRect.PreventAutoSize)
                {
                    this.btnLockRectAutoSize.IsChecked = true;
                    (this.btnLockRectAutoSize.Content as System.Windows.Controls.Image).Source = new BitmapImage(new Uri("Images/locked.png", UriKind.Relative));
                    this.btnLockRectAutoSize.ToolTip = Global.Strings("UNLOCK_RECT");
                }
                else
                {
                    this.btnLockRectAutoSize.IsChecked = false;
                    (this.btnLockRectAutoSize.Content as System.Windows.Controls.Image).Source = new BitmapImage(new Uri("Images/unlocked.png", UriKind.Relative));
                    this.btnLockRectAutoSize.ToolTip = Global.Strings("LOCK_RECT");
                }

                // The image lock state is shown only for image rects; for other rects the button
                // keeps its previous checked state and icon.
                ImageDisplayRect img = selectedParameter.RelatedDisplayRect as ImageDisplayRect;
                if (img != null)
                {
                    // Resize mode None is shown as locked; any other mode is shown as unlocked.
                    if (img.ImageAutoSizeMode == ImageDisplayRect.ImageResizeModes.None)
                    {
                        this.btnLockImageAutoSize.IsChecked = true;
                        (this.btnLockImageAutoSize.Content as System.Windows.Controls.Image).Source = new BitmapImage(new Uri("Images/image-locked.png", UriKind.Relative));
                        this.btnLockImageAutoSize.ToolTip = Global.Strings("UNLOCK_IMAGE_SIZE");
                    }
                    else
                    {
                        this.btnLockImageAutoSize.IsChecked = false;
                        (this.btnLockImageAutoSize.Content as System.Windows.Controls.Image).Source = new BitmapImage(new Uri("Images/image-unlocked.png", UriKind.Relative));
                        this.btnLockImageAutoSize.ToolTip = Global.Strings("LOCK_IMAGE_SIZE");
                    }
                }
            }

            // Groups, parameters without a rect and rects with LockedSize offer neither lock.
            if (selectedParameter is TargetDisplayFieldsGroup || selectedParameter.RelatedDisplayRect == null || selectedParameter.RelatedDisplayRect.LockedSize)
            {
                this.btnLockRectAutoSize.IsEnabled = false;
                this.btnLockImageAutoSize.IsEnabled = false;
            }
            else if (selectedParameter.RelatedDisplayRect is TextDisplayRect)
            {
                // Text rects offer only the rect size lock.
                this.btnLockRectAutoSize.IsEnabled = true;
                this.btnLockImageAutoSize.IsEnabled = false;
            }
            else
            {
                // Every other rect offers only the image size lock.
                this.btnLockRectAutoSize.IsEnabled = false;
                this.btnLockImageAutoSize.IsEnabled = true;
            }

            // Groups can always be moved; fields can be moved only when their wrapping index is
            // above 0 and below the number of top-level parameters.
            if (selectedParameter is TargetDisplayFieldsGroup || (selectedParameter.RelatedDisplayRect != null && selectedParameter.RelatedDisplayRect.IndexOfWrappingDisplayParamenter > 0
                && selectedParameter.RelatedDisplayRect.IndexOfWrappingDisplayParamenter < this.m_SelectedScreen.TargetDisplayParameters.Count))
            {
                this.btnMoveFieldUp.IsEnabled = true;
                this.btnMoveFieldDown.IsEnabled = true;
            }

            // The TFT43P resolution overrides the rules above and turns off adding, removing,
            // renaming, copying properties and moving fields.
            if (Settings.Default.Resolution == "TFT43P")
            {
                this.btnAddRect.IsEnabled = false;
                this.btnRemoveRect.IsEnabled = false;
                this.btnRenameRect.IsEnabled = false;
                this.btnCopyFieldPropertiesFrom.IsEnabled = false;
                this.btnMoveFieldUp.IsEnabled = false;
                this.btnMoveFieldDown.IsEnabled = false;
            }

            // synch status bar with tree information
            List<TargetDisplayParameter> itemsTree = selectedParameter.ParametersTree;
            StringBuilder itemDescription = new StringBuilder();
            // The status text joins the descriptions from the first tree entry to the last with "
            // / " and then shows the last entry's value, for example "Main / Coordinates / Left =
            // 10".
            itemDescription.Append(itemsTree[0].Description);
            for (int i = 1; i < itemsTree.Count; i++)
            {
                itemDescription.Append(string.Format(" / {0}", itemsTree[i].Description));
            }

            this.UpdateStatusLabel(string.Format("{0} = {1}", itemDescription, itemsTree.Last().Value));
        }

        public void SynchPlaylistControlButtons()
        {
            // Start is disabled first and re-enabled only for a playlist that has items and is not
            // already playing.
            this.btnStartPlayList.IsEnabled = false;

            if (this.m_SelectedScreen == null || this.m_SelectedScreen.PlayList == null)
            {
                return;
            }

            if (!this.m_SelectedScreen.PlayList.isEmpty && !this.m_SelectedScreen.PlayList.IsPlaying)
            {
                this.btnStartPlayList.IsEnabled = true;
            }
        }

        public void UpdateStatusLabel(string statusText)
        {
            // Only the text is set; unlike btnStopAudio_Click, no Refresh is forced.
            this.statusLabel.Text = statusText;
        }

        private void btnAddNewAnimationRect_Click(object sender, RoutedEventArgs e)
		{
            if (this.m_SelectedScreen != null)
            {
                // After every add or removal the position indexes are rebuilt from the fields'
                // current positions.
                this.m_SelectedScreen.AddNewCustomAnimatedImageRect();
                this.m_SelectedScreen.UpdatePositionIndexesFromActualPosition();
            }
		}

        private void btnAddNewImageRect_Click(object sender, RoutedEventArgs e)
        {
        	if (this.m_SelectedScreen != null)
            {
                this.m_SelectedScreen.AddNewCustomImageRect();
                this.m_SelectedScreen.UpdatePositionIndexesFromActualPosition();
            }
        }

        private void btnAddNewTextRect_Click(object sender, RoutedEventArgs e)
        {
            if (this.m_SelectedScreen != null)
            {
                this.m_SelectedScreen.AddNewCustomTextRect();
                this.m_SelectedScreen.UpdatePositionIndexesFromActualPosition();
            }
        }

        private void btnRemoveRect_Click(object sender, RoutedEventArgs e)
        {
            if (this.m_SelectedScreen != null)
            {
                this.m_SelectedScreen.RemoveSelectedRect();
                this.m_SelectedScreen.UpdatePositionIndexesFromActualPosition();
            }
        }

        private void btnRenameRect_Click(object sender, RoutedEventArgs e)
        {
            if (this.m_SelectedScreen != null)
            {
                // Renaming keeps the field's position, so no index update follows.
                this.m_SelectedScreen.RenameSelectedRect();
            }
        }

        private void btnMoveFieldUp_Click(object sender, RoutedEventArgs e)
        {
            if (this.m_SelectedScreen != null)
            {
                // True moves the selected field up and false moves it down.
                this.m_SelectedScreen.MoveSelectedField(true);
            }
        }

        private void btnMoveFieldDown_Click(object sender, RoutedEventArgs e)
        {
            if (this.m_SelectedScreen != null)
            {
                this.m_SelectedScreen.MoveSelectedField(false);
            }
        }

        private void btnResetValue_Click(object sender, RoutedEventArgs e)
        {
            if (this.m_SelectedScreen != null)
            {
                // The main screen's LCD rotation is passed even when the emergency screen is
                // selected.
                this.m_SelectedScreen.ResetSelectedValue(this.groupMainScreen.Mode.LCDRotation);
            }
        }

        private void btnAlignObjectLeft_Click(object sender, RoutedEventArgs e)
        {
            // Every align button needs a selected parameter, since its rect width and its
            // Coordinates details are read.
            if (this.m_SelectedScreen == null || this.m_SelectedScreen.SelectedParameter == null)
            {
                return;
            }

            try
            {
                // The Left detail is found under the base parameter's Coordinates entry; if either
                // is missing, First throws and the catch below skips the move.
                TargetDisplayParameter coordinates = this.m_SelectedScreen.SelectedParameter.BaseParameter.Details.First(p => p.PropertyName == TargetDisplayParameter.PropertyNames.Coordinates).Details.First(p => p.PropertyName == TargetDisplayParameter.PropertyNames.Left);
                // The flag is set before Value is written, so the write is handled the same way as
                // an edit typed into the data grid.
                coordinates.IsEditingFromDataGrid = true;
                coordinates.Value = "0";
            }
            catch
            {
                // there are no details for coordinates (like X or Left), nothing to do
            }

            // The grid and the display are refreshed even when no coordinate was changed.
            this.m_SelectedScreen.RefreshSelectedRectGridItems(this.m_SelectedScreen.SelectedParameter.RelatedDisplayRect);
            this.m_SelectedScreen.DrawDisplay();
        }

        private void btnAlignObjectCenter_Click(object sender, RoutedEventArgs e)
        {
            if (this.m_SelectedScreen == null || this.m_SelectedScreen.SelectedParameter == null)
            {
                return;
            }

            try
            {
                TargetDisplayParameter coordinates = this.m_SelectedScreen.SelectedParameter.BaseParameter.Details.First(p => p.PropertyName == TargetDisplayParameter.PropertyNames.Coordinates).Details.First(p => p.PropertyName == TargetDisplayParameter.PropertyNames.Left);
                // Center is half the free width, truncated; for example a 200-pixel rect on an
                // 800-pixel display gets Left 300, and a 201-pixel rect gets 299.
                int leftValue = (int)(0.5 * (Global.TargetDisplayResolution.Width - this.m_SelectedScreen.SelectedParameter.RelatedDisplayRect.Width));
                coordinates.IsEditingFromDataGrid = true;
                coordinates.Value = leftValue.ToString();
            }
            catch
            {
                // there are no details for coordinates (like X or Left), nothing to do
            }

            this.m_SelectedScreen.RefreshSelectedRectGridItems(this.m_SelectedScreen.SelectedParameter.RelatedDisplayRect);
            this.m_SelectedScreen.DrawDisplay();
        }

        private void btnAlignObjectRight_Click(object sender, RoutedEventArgs e)
        {
            if (this.m_SelectedScreen == null || this.m_SelectedScreen.SelectedParameter == null)
            {
                return;
            }

            try
            {
                TargetDisplayParameter coordinates = this.m_SelectedScreen.SelectedParameter.BaseParameter.Details.First(p => p.PropertyName == TargetDisplayParameter.PropertyNames.Coordinates).Details.First(p => p.PropertyName == TargetDisplayParameter.PropertyNames.Left);
                // Right alignment puts the rect's right edge on the display edge; for example 800
                // minus 200 gives Left 600.
                int leftValue = Global.TargetDisplayResolution.Width - this.m_SelectedScreen.SelectedParameter.RelatedDisplayRect.Width;
                coordinates.IsEditingFromDataGrid = true;
                coordinates.Value = leftValue.ToString();
            }
            catch
            {
                // there are no details for coordinates (like X or Left), nothing to do
            }

            this.m_SelectedScreen.RefreshSelectedRectGridItems(this.m_SelectedScreen.SelectedParameter.RelatedDisplayRect);
            this.m_SelectedScreen.DrawDisplay();
        }

        private void btnLockRectAutoSize_Checked(object sender, RoutedEventArgs e)
        {
            // A null Tag means SynchToolbarButtons has not yet stored a parameter, so there is no
            // rect to change.
            if (this.btnLockRectAutoSize.Tag == null)
            {
                return;
            }

            // A wrong Tag type or a missing rect makes a member access throw, and the catch leaves
            // everything unchanged.
            try
            {
                (this.btnLockRectAutoSize.Tag as TargetDisplayParameter).RelatedDisplayRect.PreventAutoSize = true;
                if (this.m_SelectedScreen != null)
                {
                    this.m_SelectedScreen.SelectedRect = (this.btnLockRectAutoSize.Tag as TargetDisplayParameter).RelatedDisplayRect;
                }

                // After the flag changes, the picture is repainted and the toolbar is rebuilt,
                // which resets the icon and tooltip to match the flag.
                this.picImage.Invalidate();
                this.SynchToolbarButtons(this.btnLockRectAutoSize.Tag as TargetDisplayParameter);
            }
            catch
            {
                // not a proper object
            }
        }

        private void btnLockRectAutoSize_Unchecked(object sender, RoutedEventArgs e)
        {
            if (this.btnLockRectAutoSize.Tag == null)
            {
                return;
            }

            try
            {
                (this.btnLockRectAutoSize.Tag as TargetDisplayParameter).RelatedDisplayRect.PreventAutoSize = false;
                if (this.m_SelectedScreen != null)
                {
                    this.m_SelectedScreen.SelectedRect = (this.btnLockRectAutoSize.Tag as TargetDisplayParameter).RelatedDisplayRect;
                }

                this.picImage.Invalidate();
                this.SynchToolbarButtons(this.btnLockRectAutoSize.Tag as TargetDisplayParameter);
            }
            catch
            {
                // not a proper object
            }
        }

        private void btnLockImageAutoSize_Checked(object sender, RoutedEventArgs e)
        {
            if (this.btnLockImageAutoSize.Tag == null)
            {
                return;
            }

            // Checking the image lock sets resize mode None; if the rect is not an image rect, the
            // cast yields null, the assignment throws and the catch swallows it.
            try
            {
                ((this.btnLockImageAutoSize.Tag as TargetDisplayParameter).RelatedDisplayRect as ImageDisplayRect).ImageAutoSizeMode = ImageDisplayRect.ImageResizeModes.None;
                if (this.m_SelectedScreen != null)
                {
                    this.m_SelectedScreen.SelectedRect = (this.btnLockImageAutoSize.Tag as TargetDisplayParameter).RelatedDisplayRect;
                }

                this.picImage.Invalidate();
                this.SynchToolbarButtons(this.btnLockImageAutoSize.Tag as TargetDisplayParameter);
            }
            catch
            {
                // not a proper object
            }

            // The redraw has its own try, so it runs even when the first block failed, and a null
            // screen is ignored here too.
            try
            {
                this.m_SelectedScreen.DrawDisplay();
            }
            catch (Exception)
            {
            }
        }

        private void btnLockImageAutoSize_Unchecked(object sender, RoutedEventArgs e)
        {
            if (this.btnLockImageAutoSize.Tag == null)
            {
                return;
            }

            // Unchecking the image lock restores StretchAll as the resize mode, whatever mode the
            // image had before it was locked.
            try
            {
                ((this.btnLockImageAutoSize.Tag as TargetDisplayParameter).RelatedDisplayRect as ImageDisplayRect).ImageAutoSizeMode = ImageDisplayRect.ImageResizeModes.StretchAll;
                if (this.m_SelectedScreen != null)
                {
                    this.m_SelectedScreen.SelectedRect = (this.btnLockImageAutoSize.Tag as TargetDisplayParameter).RelatedDisplayRect;
                }

                this.picImage.Invalidate();
                this.SynchToolbarButtons(this.btnLockImageAutoSize.Tag as TargetDisplayParameter);
            }
            catch
            {
                // not a proper object
            }

            try
            {
                this.m_SelectedScreen.DrawDisplay();
            }
            catch (Exception)
            {
            }
        }

        #endregion methods

        private void btnCollapseAll_Click(object sender, RoutedEventArgs e)
        {
            if (this.m_SelectedScreen == null)
            {
                return;
            }

            // Collapses go three levels deep, deepest first, with children collapsed before their
            // parent.
            foreach (TargetDisplayParameter baseParameter in this.m_SelectedScreen.TargetDisplayParameters)
            {
                if (baseParameter.Details != null)
                {
                    foreach (TargetDisplayParameter detailParameter in baseParameter.Details)
                    {
                        if (detailParameter.Details != null)
                        {
                            foreach (TargetDisplayParameter detailDetailParameter in detailParameter.Details)
                            {
                                detailDetailParameter.Collapse();
                            }
                        }

                        detailParameter.Collapse();
                    }
                }

                baseParameter.Collapse();
            }
        }
    }
}
