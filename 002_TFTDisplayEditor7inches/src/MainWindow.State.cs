using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Text;
using System.Windows;
using System.Windows.Threading;

using LordaLia.Drawing.DisplayRects;
using LordaLia.Wpf.Controls;
using TFTDisplayEditor_7_inches.Devices;
using TFTDisplayEditor_7_inches.Properties;

namespace TFTDisplayEditor_7_inches
{
    public partial class MainWindow : Window
    {
        #region State

        private ParametersGroup m_SelectedScreen;
        private WndPreviewImage m_wndPreview;
        private double m_nFormPreviewOffsetX;
        private double m_nFormPreviewOffsetY;
        private bool m_bMovingFormPreview;

        private string m_ProjectFullPath = "";
        private bool m_bDocModified;
        private bool m_bLoadingProject;
        private bool m_IsImportingProject;
        private bool m_NeedsGridItemsRefresh;

        private List<UndoRedoAction> m_UndoableActions = new List<UndoRedoAction>();
        private List<UndoRedoAction> m_RedoableActions = new List<UndoRedoAction>();
        private bool m_RestoringAction;

        private DispatcherTimer m_Timer;
        private int m_TimerTicksCounter;

        // Picture: the rect under the mouse and the edge it is on, the drag in progress
        private Border m_bOnBorder = new Border() { Horizontal = BorderHor.None, Vertical = BorderVer.None };
        private bool m_IsDraggingRect;
        private bool m_IsStartedGroupMoving;
        private DisplayRect m_MovingRect;
        private Rectangle m_BackupRect;
        private List<Rectangle> m_BackupGroupRects;
        private DispatcherTimer m_TimerRefreshWhileMoving;
        private bool m_CanRefreshCoordinatesWhileMoving = true;
        private bool m_IsCtrlPressed;
        private bool m_IsMaiuscPressed;
        private bool m_bContextMenuVisible;
        private bool m_AreRulersEnabled;
        private bool m_AreRulersEnabledSaved;

        // The in-place editor of a text field (picImage_DoubleClick), also read by the BaseView_* handlers
        private System.Windows.Forms.Integration.ElementHost m_TextBoxHost;
        private TextDisplayRect m_EditingTextRect;
        private System.Windows.Controls.TextBox textBox;
        private TextDisplayRect textRect;
        private Graphics gr;

        private System.Windows.Controls.DataGrid gridBase
        {
            get { return ExtractWrappingTextParamFromRect().RelatedGrid; }
        }

        // Floor table and export drives
        private double m_FloorHeadersWidth;
        private string m_SelectedFileAudioPath = "";
        private int m_nPrevIndex = -1;
        private bool m_bWorking;
        private int m_nDrivesCount;
        private int m_PreviousDriveIndex;

        #endregion

        #region Members used by other classes

        /// <summary>
        /// Set while an undo or redo restores a value, so the changes it makes are not recorded again.
        /// </summary>
        public bool IsRestoringAction
        {
            get { return m_RestoringAction; }
            set { m_RestoringAction = value; }
        }

        public bool IsLoadingProject
        {
            get { return m_bLoadingProject; }
        }

        public bool IsImportingProject
        {
            get { return m_IsImportingProject; }
        }

        public ParametersGroup SelectedScreen
        {
            get { return m_SelectedScreen; }
        }

        public void setProjectFullPath(string projectFullPath)
        {
            m_ProjectFullPath = projectFullPath;
        }

        /// <summary>
        /// Records the value a parameter had before a change, or a rotation (null parameter), as the
        /// last undoable action; a new change makes the undone actions no longer redoable.
        /// </summary>
        public void UndoRedoBackupAction(TargetDisplayParameter parameter, object valueToBackup)
        {
            _AddUndoableAction(new UndoRedoAction(parameter, valueToBackup));
        }

        /// <summary>
        /// Records the text a floor table item had before a change of its floor message or description.
        /// </summary>
        public void UndoRedoBackupAction(FloorTableItem item, object valueToBackup, DisplayItem itemProperty)
        {
            _AddUndoableAction(new UndoRedoAction(item, valueToBackup, itemProperty));
        }

        private void _AddUndoableAction(UndoRedoAction action)
        {
            m_UndoableActions.Add(action);
            m_RedoableActions.Clear();
            btnUndo.IsEnabled = true;
            btnRedo.IsEnabled = false;
        }

        #endregion

        #region Screens setup

        /// <summary>
        /// Loads the default project of a device for a rotation. With defaultsOnly it only gives the
        /// fields and options of both screens their default values for the rotation's orientation;
        /// otherwise it becomes the current project, a new one not yet saved.
        /// </summary>
        private void LoadDefaultProject(string targetDevice, StandardRotations rotation, bool defaultsOnly)
        {
            string path = Global.DefaultProjectPath(targetDevice, rotation);
            if (!defaultsOnly)
            {
                if (LoadProject(path, false) != null)
                    Title = Global.AppTitle;
                return;
            }

            // Without a default project the fields keep the defaults the device code gave them
            if (!File.Exists(path))
                return;
            StringBuilder content = new StringBuilder(File.ReadAllText(path));
            int orientation = (rotation == StandardRotations._90deg || rotation == StandardRotations._270deg) ? 1 : 0;
            foreach (ParametersGroup group in new ParametersGroup[] { groupMainScreen, groupEmergencyScreen })
            {
                foreach (DisplayRect rect in group.DisplayRects)
                    rect.LoadDefaultValues(content, orientation);
                if (group.MainOptions != null)
                    group.MainOptions.LoadDefaultValues(content, orientation);
                if (group.Mode != null)
                    group.Mode.LoadDefaultValues(content, orientation);
            }
        }

        /// <summary>
        /// Gives the picture a new image of the display's size at the view zoom, with 20 px more on
        /// each side for the rulers when they are shown.
        /// </summary>
        private void _ResizeMainPicture()
        {
            int rulers = LordaLia.Drawing.DisplayRects.Initialization.EnableMillimiteredRulers ? 2 * Global.RulerSize : 0;
            int width = (int)(Global.TargetDisplayResolution.Width * Global.ViewZoom) + rulers;
            int height = (int)(Global.TargetDisplayResolution.Height * Global.ViewZoom) + rulers;

            picImage.Image = new Bitmap(width, height);
            picImage.Size = new System.Drawing.Size(width, height);
            picImageHost.Width = width;
            picImageHost.Height = height;
        }

        private void InitMainScreenGroup()
        {
            switch (Settings.Default.Resolution)
            {
                case "TFT28P": TFT28.InitMainScreenGroup(groupMainScreen, this); break;
                case "TFT43P": TFT43.InitMainScreenGroup(groupMainScreen, this); break;
                default: TFT70.InitMainScreenGroup(groupMainScreen, this); break;
            }
        }

        /// <summary>
        /// Only the 7" device has an emergency screen.
        /// </summary>
        private void InitEmergencyScreenGroup()
        {
            if (Settings.Default.Resolution == "TFT70P")
                TFT70.InitEmergencyScreenGroup(groupEmergencyScreen, this);
        }

        #endregion
    }
}
