using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media.Animation;

using LordaLia.Drawing.DisplayRects;
using TFTDisplayEditor_7_inches.DisplayRects.Image;
using TFTDisplayEditor_7_inches.DisplayRects.Text;
using TFTDisplayEditor_7_inches.Properties;

namespace TFTDisplayEditor_7_inches
{
    public partial class MainWindow : Window
    {        
        public MainWindow()
        {
            InitializeLayout();
            Title = Global.AppTitle;
        }

        #region Window events

        /// <summary>
        /// Starts the editor once the window exists: texts, repository and library, then a new
        /// project of the last used device, or the project the program was opened with.
        /// </summary>
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            Global.InitData();
            InitVoicerLangColumns();
            mnuItemOptionsViewHiddenProps.IsChecked = Settings.Default.ShowHiddenParams;

            LoadDefaultProject(Settings.Default.Resolution, Global.CurrentDisplayRotation, false);
            if (!string.IsNullOrEmpty(Global.AppStartupProjectClickedName) && LoadProject(Global.AppStartupProjectClickedName, false) != null)
                Title = string.Format("{0} - {1}.ssd", Global.AppTitle, Path.GetFileNameWithoutExtension(Global.AppStartupProjectClickedName));

            UpdateStrings();
            UpdateContextMenuDescriptions();
            cboDrives.SelectedIndex = FillComboDrives();

            // The toolbars follow the selected tab again, now that a screen is loaded
            tabMain.RaiseEvent(new SelectionChangedEventArgs(Selector.SelectionChangedEvent, new object[0], new object[] { tabMain.SelectedItem }));
        }

        private void Window_Activated(object sender, EventArgs e)
        {
        }

        private void Window_LocationChanged(object sender, EventArgs e)
        {
            if (m_wndPreview != null)
                SetRelativeFormPreviewPosition(0, 0, false);
        }

        private void Window_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            if (m_wndPreview != null)
                SetRelativeFormPreviewPosition(0, 0, false);
        }

        private void Window_LayoutUpdated(object sender, EventArgs e)
        {
            // The tables' columns follow their headers once the headers' width changes: the floor
            // table tab shown, the window resized
            if (tabMain.SelectedItem != tabFloorTable || gridFloorTableColumnHeaders.ActualWidth == m_FloorHeadersWidth)
                return;

            m_FloorHeadersWidth = gridFloorTableColumnHeaders.ActualWidth;
            AdjustFloorTableColumnWidths();
            AdjustServiceMessagesColumnWidths();
        }

        private void Window_Closing(object sender, CancelEventArgs e)
        {
            // A modified project is offered for saving; Cancel keeps the editor open
            if (!_CanReplaceCurrentProject())
            {
                e.Cancel = true;
                return;
            }
            Settings.Default.Save();
        }

        #endregion

        #region Toolbar and tabs

        /// <summary>
        /// A new project is the default project of the current device.
        /// </summary>
        private void btnNewProject_Click(object sender, RoutedEventArgs e)
        {
            if (!_CanReplaceCurrentProject())
                return;

            EnableAllControls(false);
            try
            {
                LoadDefaultProject(Settings.Default.Resolution, Global.CurrentDisplayRotation, false);
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, Global.AppTitle, MessageBoxButton.OK, MessageBoxImage.Error);
                Global.Log(string.Format("LoadDefaultProject() error in btnNewProject_Click() => {0}", ex.Message));
            }
            EnableAllControls(true);
        }

        private void gridSplitterMain_IsMouseCapturedChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // At the end of a drag the grids of both screens fit the new width of the properties column
            if (!gridSplitterMain.IsMouseCaptured)
            {
                groupMainScreen.FitGridsWidth();
                groupEmergencyScreen.FitGridsWidth();
            }
        }

        private void gridSplitterMain_LayoutUpdated(object sender, EventArgs e)
        {
            // LayoutUpdated fires very often: the grids follow the splitter only while it is dragged
            if (gridSplitterMain.IsDragging && m_SelectedScreen != null)
                m_SelectedScreen.FitGridsWidth();
        }

        private void tabMain_MouseLeftButtonUp(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            // A click beside the picture ends the editing of a text in place
            UpdateTextFromView();
        }

        #endregion

        #region Picture

        /// <summary>
        /// Draws over the picture what its image lacks: the field being animated, on each tick of the
        /// animation, and the frame of the field under the mouse (of its whole group while Shift is held).
        /// </summary>
        private void picImage_Paint(object sender, System.Windows.Forms.PaintEventArgs e)
        {
            if (m_bLoadingProject || m_SelectedScreen == null)
                return;

            // The fields are drawn in display coordinates, inside the rulers' 20 px
            if (LordaLia.Drawing.DisplayRects.Initialization.EnableMillimiteredRulers)
                e.Graphics.TranslateTransform(Global.RulerSize, Global.RulerSize);

            // The picture shows the screen as drawn by the screen: unrotated
            if (m_Timer != null && m_SelectedScreen.AnimatingRect != null)
                m_SelectedScreen.DrawRect(e.Graphics, m_SelectedScreen.AnimatingRect, m_SelectedScreen.BackGroundRect);

            if (m_SelectedScreen.SelectedRect == null)
                return;
            List<DisplayRect> framedRects = new List<DisplayRect>() { m_SelectedScreen.SelectedRect };
            if (m_IsMaiuscPressed && m_SelectedScreen.SelectedFieldsGroup != null)
                framedRects = m_SelectedScreen.SelectedFieldsGroup.ChildrenAsRects;
            foreach (DisplayRect rect in framedRects)
                e.Graphics.DrawRectangle(System.Drawing.Pens.Red, rect.ViewRect);
        }

        /// <summary>
        /// The menu offers what the field under the mouse has; while it is open that field stays selected.
        /// </summary>
        private void mnuPictureContext_Popup(object sender, EventArgs e)
        {
            m_bContextMenuVisible = true;

            DisplayRect rect = m_SelectedScreen == null ? null : m_SelectedScreen.SelectedRect;
            mnuItemPicCtxUsed.Visible = rect != null;
            mnuItemPicCtxUsed.Checked = rect != null && rect.Used;
            mnuItemPicCtxFont.Visible = rect is TextDisplayRect;
            mnuItemPicCtxFontColor.Visible = rect is TextDisplayRect;
            mnuItemPicCtxPreviewText.Visible = rect is TextDisplayRect;
            mnuItemPicCtxAltPreviewText.Visible = rect is GenericTwoStateText;
            mnuItemPicCtxImageAnimationSpeed.Visible = rect is AnimatedImageDisplayRect;
            mnuItemPicCtxStaticImages.Visible = rect is AnimatedImageDisplayRect && rect.ItemName == DisplayItem.LiftDir;
            mnuItemPicCtxBackColor.Visible = rect is BackgroundDisplayRect && Settings.Default.Resolution == "TFT28P";
            mnuItemPicCtxAnalogClockStyle.Visible = rect is AnalogueClock;
            mnuItemPicCtxMultimediaFiles.Visible = rect is PlayListDisplayRect;
            mnuItemPicCtxSendBackward.Visible = rect != null;
        }

        private void mnuPictureContext_Collapse(object sender, EventArgs e)
        {
            m_bContextMenuVisible = false;
        }

        private void mnuItemPicCtxUsed_Click(object sender, EventArgs e)
        {
            m_SelectedScreen.ToggleSelectedRectIsUsed();
        }

        private void mnuItemPicCtxFont_Click(object sender, EventArgs e)
        {
            m_SelectedScreen.ChangeSelectedRectProperty(TargetDisplayParameter.PropertyNames.Font, -1);
        }

        private void mnuItemPicCtxFontColor_Click(object sender, EventArgs e)
        {
            m_SelectedScreen.ChangeSelectedRectProperty(TargetDisplayParameter.PropertyNames.FontColor, -1);
        }

        private void mnuItemPicCtxPreviewText_Click(object sender, EventArgs e)
        {
            m_SelectedScreen.ChangeSelectedRectProperty(TargetDisplayParameter.PropertyNames.PreviewText, -1);
        }

        private void mnuItemPicCtxAltPreviewText_Click(object sender, EventArgs e)
        {
            m_SelectedScreen.ChangeSelectedRectProperty(TargetDisplayParameter.PropertyNames.PreviewText, 1);
        }

        private void mnuItemPicCtxImageAnimationSpeed_Click(object sender, EventArgs e)
        {
            m_SelectedScreen.ChangeSelectedRectProperty(TargetDisplayParameter.PropertyNames.AnimationSpeed, -1);
        }

        private void mnuItemPicCtxStaticImages_Click(object sender, EventArgs e)
        {
            m_SelectedScreen.ChangeSelectedRectProperty(TargetDisplayParameter.PropertyNames.NumStaticImages, -1);
        }

        private void mnuItemPicCtxBackColor_Click(object sender, EventArgs e)
        {
            m_SelectedScreen.ChangeSelectedRectProperty(TargetDisplayParameter.PropertyNames.BackgroundColor, -1);
        }

        private void mnuItemPicCtxAnalogClockStyle_Click(object sender, EventArgs e)
        {
            m_SelectedScreen.ChangeSelectedRectProperty(TargetDisplayParameter.PropertyNames.AnalogueClockStyle, -1);
        }

        private void mnuItemPicCtxMultimediaFiles_Click(object sender, EventArgs e)
        {
            m_SelectedScreen.ChangeSelectedRectProperty(TargetDisplayParameter.PropertyNames.NumMediaFiles, -1);
        }

        /// <summary>
        /// Draws the field one place earlier among the screen's fields, under the field drawn before it.
        /// </summary>
        private void mnuItemPicCtxSendBackward_Click(object sender, EventArgs e)
        {
            DisplayRect rect = m_SelectedScreen.SelectedRect;
            List<DisplayRect> rects = m_SelectedScreen.DisplayRects;
            int index = rects.IndexOf(rect);
            if (index < 1)
                return;

            rects.RemoveAt(index);
            rects.Insert(index - 1, rect);
            SomeDocumentValueChanged(m_SelectedScreen.SelectedParameterFromRect);
            m_SelectedScreen.DrawDisplay();
        }

        #endregion
    }


}
