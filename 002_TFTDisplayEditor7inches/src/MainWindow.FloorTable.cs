/*
 * Edits the floor table and the service messages table in the main window, and drives the floating
 * preview window that shows a thumbnail of a floor row. Mouse moves over a grid row or over an
 * entry of an image-index combo put that row's thumbnail into `m_wndPreview`.
 * `m_bMovingFormPreview` stops those redraws while `SetRelativeFormPreviewPosition` is moving the
 * window. The language columns (EN to CZ) hold voice files: they can't be edited in place, a
 * double-click selects a file, Delete removes it, and `_SetCurrentAudioFile` tracks the file the
 * play button uses. `RotateFormPreview` must have created `m_wndPreview` before the hover handlers
 * run, because they use it without a null check.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Microsoft.Win32;
using System.IO;
using System.Windows.Media.Animation;
using System.Windows.Media.Effects;
using System.Drawing;

using LordaLia.Drawing.DisplayRects;
using LordaLia.Wpf.Controls;


using DataGrid = System.Windows.Controls.DataGrid;
using DataGridRow = System.Windows.Controls.DataGridRow;
using DataGridCell = System.Windows.Controls.DataGridCell;
using DataGridColumn = System.Windows.Controls.DataGridColumn;
using DataGridRowEventArgs = System.Windows.Controls.DataGridRowEventArgs;
using DataGridRowDetailsEventArgs = System.Windows.Controls.DataGridRowDetailsEventArgs;
using SelectedCellsChangedEventArgs = System.Windows.Controls.SelectedCellsChangedEventArgs;
using DataGridBeginningEditEventArgs = System.Windows.Controls.DataGridBeginningEditEventArgs;
using DataGridCellEditEndingEventArgs = System.Windows.Controls.DataGridCellEditEndingEventArgs;
using DataGridRowEditEndingEventArgs = System.Windows.Controls.DataGridRowEditEndingEventArgs;

namespace TFTDisplayEditor_7_inches
{
    public partial class MainWindow : Window
    {
        /// <summary>
        /// Rebuilds the drop-down on every opening. It offers one entry per field of the other
        /// screen whose display rect has exactly the same runtime type as the selected field's
        /// rect. Choosing an entry copies that field's properties onto the selected one and records
        /// the change for undo.
        /// </summary>
        private void btnCopyFieldPropertiesFrom_Opened(object sender, RoutedEventArgs e)
        {
            ScrollViewer sv = btnCopyFieldPropertiesFrom.DropDownContent as ScrollViewer;
            if (sv == null) return;

            StackPanel stackPanel = sv.Content as StackPanel;
            if (stackPanel == null) return;

            // Emptied first, so entries don't pile up over repeated openings. With nothing
            // selected the menu stays empty.
            stackPanel.Children.Clear();

            if (m_SelectedScreen == null ||
                m_SelectedScreen.SelectedParameter == null)
                return;

            TargetDisplayParameter selectedTargetField = m_SelectedScreen.SelectedParameter;
            ParametersGroup groupTo = null;
            string tabNameTo = "";

            // The source screen is the opposite one: the emergency screen copies from the main
            // screen, and any other selected screen copies from the emergency screen.
            if (m_SelectedScreen == groupEmergencyScreen)
            {
                tabNameTo = tabGroupMainScreen.Header.ToString();
                groupTo = groupMainScreen;
            }
            else
            {
                tabNameTo = tabGroupEmergencyScreen.Header.ToString();
                groupTo = groupEmergencyScreen;
            }

            // Field groups and fields without a rect are left out. The type test uses `GetType()`
            // equality, so a rect of a derived type doesn't match its base type. The query is
            // deferred and runs in the `foreach` below.
            var fieldToCopy = from p in groupTo.TargetDisplayParameters
                              where !(p is TargetDisplayFieldsGroup) &&
                                    p.RelatedDisplayRect != null &&
                                    p.RelatedDisplayRect.GetType() == selectedTargetField.RelatedDisplayRect.GetType()
                              select p;

            foreach (TargetDisplayParameter param in fieldToCopy)
            {
                // `Tag` carries the source parameter, so the shared click handler reads its source
                // from the sender and not from a captured loop variable.
                MenuItem miCopyFrom = new MenuItem()
                {
                    Header = string.Format("da {0}/{1}", tabNameTo, param.Description),
                    Margin = new Thickness(3),
                    Tag = param
                };

                // The handler captures `selectedTargetField` as it was when the menu opened, so a
                // later change of selection doesn't change the target. `IsRestoringAction` is
                // raised for the copy and lowered after it.
                miCopyFrom.Click += delegate(object sndr, RoutedEventArgs eargs)
                {
                    Global.AppMainWindow.IsRestoringAction = true;
                    btnCopyFieldPropertiesFrom.IsOpen = false;
                    TargetDisplayParameter sourceParam = (sndr as MenuItem).Tag as TargetDisplayParameter;
                    if (sourceParam != null)
                    {
                        // `CopyPropertiesFrom` runs first, and its return value is handed with the
                        // target's base parameter to `UndoRedoBackupAction` as the undo record.
                        // The grid rows of the rect are then refreshed so they show the copied
                        // values.
                        UndoRedoBackupAction(selectedTargetField.BaseParameter,
                            selectedTargetField.BaseParameter.CopyPropertiesFrom(sourceParam));
                        m_SelectedScreen.RefreshSelectedRectGridItems(selectedTargetField.RelatedDisplayRect);
                    }
                    Global.AppMainWindow.IsRestoringAction = false;
                };

                stackPanel.Children.Add(miCopyFrom);
            }

        }


        /// <summary>
        /// Walks up the visual tree from the element under the mouse to the enclosing
        /// `ComboBoxItem` and turns its content into an image index. Content "7" gives 7, and the
        /// `NO_IMAGE_CAPTION` entry gives 20. Anything else, such as the drop-down's scrollbar,
        /// gives `int.MinValue`, which callers reject as negative.
        /// </summary>
        private int GetHoverComboItemValue(object sender, System.Windows.Input.MouseEventArgs e)
        {
            DependencyObject source = (DependencyObject)e.OriginalSource;

            while (source != null && !(source is ComboBoxItem))
                source = System.Windows.Media.VisualTreeHelper.GetParent(source);

            if (source == null)
                return int.MinValue;


            string strValue = (source as ComboBoxItem).Content.ToString();
            int imgIdx = int.MinValue;
            if (int.TryParse(strValue, out imgIdx))
                return imgIdx;

            else if (strValue == Global.NO_IMAGE_CAPTION)
                return 20;

            return int.MinValue;
        }

        private void gridFloorTableCombo_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {

            
        }

        /// <summary>
        /// Maps a point of the preview window onto the floor grid through screen coordinates and
        /// shows the thumbnail of the row found there. It does this only while the floor table tab
        /// is selected.
        /// </summary>
        void m_wndPreview_MouseMoveAndLButtonDownAt(double ClientX, double ClientY)
        {
            DataGrid gridToUse = null;
            if (tabMain.SelectedItem == tabFloorTable)
                gridToUse = gridFloorTable;
            else
                return;

            System.Windows.Point screenPoint = m_wndPreview.PointToScreen(new System.Windows.Point(ClientX, ClientY));
            System.Windows.Point gridPoint = gridFloorTable.PointFromScreen(screenPoint);

            m_wndPreview.DebugTextColor = new System.Windows.Media.SolidColorBrush(
                System.Windows.Media.Colors.White);

            if (gridToUse == gridFloorTable)
            {
                // The row comes from the height alone: Y = 95 with `RowHeight` 24 gives row 3. The
                // cast truncates toward zero, so Y between -24 and 0 also gives row 0. The next
                // test drops rows past the table's end.
                int rowIdx = (int)(gridPoint.Y / gridToUse.RowHeight);
                if (rowIdx > -1 && rowIdx < Global.FloorTable.Items.Count)
                {
                    FloorTableItem item = Global.FloorTable.Items[rowIdx];
                    if (item == null)
                        return;

                    // Passes `null` as the image index, unlike the combo hover, which passes the
                    // hovered index. No redraw happens while the window is being moved.
                    if (!m_bMovingFormPreview)
                        m_wndPreview.BackgroundImage = groupMainScreen.GetDisplayThumbnail(item, null, m_wndPreview);
                }
            }
        }

        /// <summary>
        /// The preview reports how far it was dragged, and the offsets are accumulated as its
        /// position relative to this window.
        /// </summary>
        void m_wndPreview_MouseMoveAt(double x_offset, double y_offset)
        {
            SetRelativeFormPreviewPosition(x_offset, y_offset, true);
        }

        /// <summary>
        /// The preview belongs to the floor table tab. On any other tab it becomes transparent and
        /// is hidden, and on that tab it gets 0.7 opacity.
        /// </summary>
        void m_wndPreview_VisibleChanged(object sender, EventArgs e)
        {
            if (tabMain.SelectedItem != tabFloorTable)
            {
                m_wndPreview.Opacity = 0.0;
                m_wndPreview.Hide();
            }
            else
                m_wndPreview.Opacity = 0.7;
        }


        /// <summary>
        /// Anchors the preview at the bottom-right of this window, 34 px in from the right edge and
        /// 14 px plus the status bar above the bottom, moved by the accumulated user offsets. With
        /// `Left` 100, `ActualWidth` 1200, a preview 480 wide and offset 0, X = 100 + 1200 − 480 −
        /// 34 = 786.
        /// </summary>
        public void SetRelativeFormPreviewPosition(double x_offset, double y_offset, bool fromFormPreview)
        {
            // While this flag is set, the hover handlers leave the preview image alone. Any
            // exception is swallowed before the flag is cleared, so it is always reset.
            m_bMovingFormPreview = true;
            try
            {
                // Only moves reported by the preview change the offsets. With false (window moved
                // or resized, or a new preview) it re-anchors and keeps the user's offset.
                if (fromFormPreview)
                {
                    m_nFormPreviewOffsetX += x_offset;
                    m_nFormPreviewOffsetY += y_offset;
                }

                System.Windows.Point currPos = new System.Windows.Point(
                    m_nFormPreviewOffsetX + this.Left + this.ActualWidth - m_wndPreview.Width - 34,
                    m_nFormPreviewOffsetY + this.Top + this.ActualHeight - m_wndPreview.Height - statusBarMain.ActualHeight - 14);

                m_wndPreview.Left = currPos.X;
                m_wndPreview.Top = currPos.Y;
            }
            catch { }

            m_bMovingFormPreview = false;
        }


        /// <summary>
        /// Replaces the preview with a new window for the current target resolution and rotation.
        /// The old one is closed first, so only one exists at a time.
        /// </summary>
        public void RotateFormPreview(StandardRotations rotation)
        {
            if (m_wndPreview != null)
            {
                m_wndPreview.Close();
                m_wndPreview = null;
            }

            // The boolean passed to the constructor depends on the rotation: for TFT28P it is true
            // for rotations other than 90° and 270°. For every other resolution it is true only
            // for 90° and 270°.
            if (Properties.Settings.Default.Resolution == "TFT28P")
            {
                m_wndPreview = new WndPreviewImage(Global.TargetDisplayResolution.Width,
                    Global.TargetDisplayResolution.Height,
                    !(rotation == StandardRotations._90deg ||
                    rotation == StandardRotations._270deg));
            }
            else
            {
                m_wndPreview = new WndPreviewImage(Global.TargetDisplayResolution.Width,
                        Global.TargetDisplayResolution.Height,
                        (rotation == StandardRotations._90deg ||
                        rotation == StandardRotations._270deg));
            }

            // Manual placement, so the `Left` and `Top` set by `SetRelativeFormPreviewPosition`
            // are used instead of a system-chosen spot.
            m_wndPreview.WindowStartupLocation = WindowStartupLocation.Manual;
            m_wndPreview.ResizeMode = System.Windows.ResizeMode.NoResize;

            SetRelativeFormPreviewPosition(0, 0, false);
            m_wndPreview.SetFormParent(this);

            m_wndPreview.Owner = this;

            // The handlers go on the fresh window only, because the closed one was dropped
            // together with its subscriptions.
            m_wndPreview.MouseMoveAndLButtonDownAt += m_wndPreview_MouseMoveAndLButtonDownAt;
            m_wndPreview.MouseMoveAt += m_wndPreview_MouseMoveAt;
            m_wndPreview.VisibleChanged += m_wndPreview_VisibleChanged;
        }

        /// <summary>
        /// Shows the thumbnail for the combo entry under the mouse while the drop-down is open. It
        /// ignores moves off an entry (negative value) and moves over the entry already shown
        /// (`m_nPrevIndex`).
        /// </summary>
        private void gridFloorTableCombo_MouseMove(object sender, System.Windows.Input.MouseEventArgs e)
        {
            int imgIdx = GetHoverComboItemValue(sender, e);
            if (imgIdx < 0) return;

            // `m_bWorking` stops a nested call while a thumbnail is being built. It is cleared on
            // the early exit for an unchanged index and at the end.
            if (m_bWorking) return;
            m_bWorking = true;

            if (imgIdx == m_nPrevIndex)
            {
                m_bWorking = false;
                return;
            }


            // The combo's `DataContext` is the floor row it belongs to, which gives the thumbnail
            // its text.
            ComboBox combo = sender as ComboBox;
            FloorTableItem item = combo.DataContext as FloorTableItem;
            if (item == null) return;

            m_nPrevIndex = imgIdx;
            if (!m_bMovingFormPreview)
                m_wndPreview.BackgroundImage = groupMainScreen.GetDisplayThumbnail(item, imgIdx, m_wndPreview);

            if (m_wndPreview.Visibility != System.Windows.Visibility.Visible)
                m_wndPreview.Show();

            m_bWorking = false;
        }

        /// <summary>
        /// Stores the combo's final choice in the row. An entry that doesn't parse as a number (the
        /// no-image caption) becomes 20, the same value `GetHoverComboItemValue` gives that entry.
        /// </summary>
        private void gridFloorTableCombo_DropDownClosed(object sender, EventArgs e)
        {
            if (!(sender is ComboBox) || (sender as ComboBox).SelectedItem == null)
                return;
            
            FloorTableItem item = (sender as ComboBox).DataContext as FloorTableItem;
            if(item != null)
            {
                int imgIdx;
                if (!int.TryParse((sender as ComboBox).SelectedItem.ToString(), out imgIdx))
                    imgIdx = 20;
                
                // Only a real change is written and committed. The selected screen is redrawn in
                // every case that gets past the first test.
                if (item.FloorImageIndex != imgIdx)
                {
                    item.FloorImageIndex = imgIdx;

                    //
                    // CommitEdit is mandatory otherwise both the model and view won't be notified of the change
                    //
                    item.RelatedGrid.CommitEdit();
                }
            }

            if(m_SelectedScreen != null)
                m_SelectedScreen.DrawDisplay();
        }

        private void gridFloorTable_Loaded(object sender, RoutedEventArgs e)
        {
        }

        /// <summary>
        /// The column header names the language, so the current cell's voice file for that language
        /// becomes the current audio file. `_SetCurrentAudioFile` enables playback only if the file
        /// exists.
        /// </summary>
        private void gridFloorTable_CurrentCellChanged(object sender, EventArgs e)
        {
            DataGrid grid = sender as DataGrid;
            if (grid != null && grid.CurrentCell != null && grid.CurrentCell.Column != null &&
                grid.CurrentCell.Column.Header != null && grid.CurrentCell.Item is FloorTableItem)
            {
                _SetCurrentAudioFile((grid.CurrentCell.Item as FloorTableItem).GetVoiceFile(grid.CurrentCell.Column.Header.ToString()));
            }
        }

        /// <summary>
        /// Each row remembers its grid and row container. `DropDownClosed` uses the grid for
        /// `CommitEdit`, and `FloorMessageChanged` and `FloorDescriptionChanged` use the row for
        /// `GetIndex`.
        /// </summary>
        private void gridFloorTable_LoadingRow(object sender, DataGridRowEventArgs e)
        {
            FloorTableItem item = e.Row.DataContext as FloorTableItem;
            if (item != null)
            {
                item.RelatedGrid = sender as DataGrid;
                item.RelatedGridRow = e.Row;
            }
        }

        private void gridFloorTable_RowDetailsVisibilityChanged(object sender, DataGridRowDetailsEventArgs e)
        {

        }

        private void gridFloorTable_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {

        }

        private void gridFloorTable_SelectedCellsChanged(object sender, SelectedCellsChangedEventArgs e)
        {
        }

        /// <summary>
        /// Language columns hold voice files, not text, so in-place editing is cancelled for them;
        /// double-click and Delete handle them instead. Any other column edits normally.
        /// </summary>
        private void gridFloorTable_BeginningEdit(object sender, DataGridBeginningEditEventArgs e)
        {
            if (e.Column == null || e.Column.Header == null) return;
            var col = e.Column.Header.ToString();
            if (!(col == "EN" || col == "IT" || col == "FR" || col == "DE" || col == "RU" ||
                col == "ES" || col == "PT" || col == "CZ"))
                return;

            e.Cancel = true;
        }

        private void gridFloorTable_CellEditEnding(object sender, DataGridCellEditEndingEventArgs e)
        {

        }

        /// <summary>
        /// After a row edit, both screens rebuild the floor messages of that row index so their
        /// texts follow the table. Failures are ignored.
        /// </summary>
        private void gridFloorTable_RowEditEnding(object sender, DataGridRowEditEndingEventArgs e)
        {
            try
            {
                int rowIdx = (int)e.Row.GetIndex();
                groupMainScreen.UpdateFloorMessages(rowIdx);
                groupEmergencyScreen.UpdateFloorMessages(rowIdx);
            }
            catch { }
        }

        /// <summary>
        /// Fits the floor message rect of the main screen to the new text and font. The emergency
        /// screen is fitted too only at resolution TFT70P.
        /// </summary>
        public void FloorMessageChanged(FloorTableItem item)
        {
            try
            {
                Rectangle newRect = groupMainScreen.AdjustFloorRectToTextAndFont(item, DisplayItem.FloorMessage);

                if (Properties.Settings.Default.Resolution == "TFT70P")
                    groupEmergencyScreen.AdjustFloorRectToTextAndFont(item, DisplayItem.FloorMessage);

                // The undo record holds the row index, the text backed up before the change and
                // the main screen's new rect. The emergency screen's rect isn't part of it.
                Global.AppMainWindow.UndoRedoBackupAction(item,
                    new PreviewTextAndRect((int)(item.RelatedGridRow.GetIndex()), item.FloorTextBackupped, newRect),
                    DisplayItem.FloorMessage);
            }
            catch { }
        }

        /// <summary>
        /// Same steps as `FloorMessageChanged`, for the floor description field and its backed-up
        /// description text.
        /// </summary>
        public void FloorDescriptionChanged(FloorTableItem item)
        {
            try
            {
                Rectangle newRect = groupMainScreen.AdjustFloorRectToTextAndFont(item, DisplayItem.FloorDecriptionMessage);

                if (Properties.Settings.Default.Resolution == "TFT70P")
                    groupEmergencyScreen.AdjustFloorRectToTextAndFont(item, DisplayItem.FloorDecriptionMessage);

                Global.AppMainWindow.UndoRedoBackupAction(item,
                    new PreviewTextAndRect((int)(item.RelatedGridRow.GetIndex()), item.FloorDescriptionBackupped, newRect),
                    DisplayItem.FloorDecriptionMessage);
            }
            catch { }
        }

        private void gridFloorTable_MouseEnter(object sender, System.Windows.Input.MouseEventArgs e)
        {
            
            
        }

        /// <summary>
        /// Hovering a row shows its thumbnail and opens the preview if it is hidden. Moves outside
        /// any row change nothing.
        /// </summary>
        private void gridFloorTable_MouseMove(object sender, System.Windows.Input.MouseEventArgs e)
        {
            DataGridCell clickedCell;
            DataGridRow clickedRow = (sender as DataGrid).GetClickedRow(e, out clickedCell);
            if (clickedRow == null)
                return;

            FloorTableItem item = clickedRow.DataContext as FloorTableItem;
            if (item == null)
                return;

            if(!m_bMovingFormPreview)
                m_wndPreview.BackgroundImage = groupMainScreen.GetDisplayThumbnail(item, null, m_wndPreview);

            if (m_wndPreview.Visibility != System.Windows.Visibility.Visible)
                m_wndPreview.Show();
        }

        private void gridFloorTable_MouseLeftButtonUp(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
        }

        /// <summary>
        /// A double-click on a language cell lets the row choose a voice file for that language.
        /// After a successful choice that file becomes current, and an exception clears the current
        /// file. The preview is faded out first.
        /// </summary>
        private void gridFloorTable_MouseDoubleClick(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            DataGridCell clickedCell = null;
            DataGridRow clickedRow = (sender as DataGrid).GetClickedRow(e, out clickedCell);
            if (clickedRow == null || clickedCell == null || clickedCell.Column == null ||
                clickedCell.Column.Header == null)
                return;

            var col = clickedCell.Column.Header.ToString();
            if (!(col == "EN" || col == "IT" || col == "FR" || col == "DE" || col == "RU" ||
                    col == "ES" || col == "PT" || col == "CZ"))
                return;

            FloorTableItem item = clickedRow.DataContext as FloorTableItem;
            if (item == null)
                return;

            if (m_wndPreview != null)
                m_wndPreview.HideSlow();

            try
            {
                string selectedFilePath = "";
                if (item.SelectVoiceFile((string)(clickedCell.Column.Header), out selectedFilePath))
                    _SetCurrentAudioFile(selectedFilePath);
            }
            catch
            {
                _SetCurrentAudioFile("");
            }
        }

        /// <summary>
        /// Scrolls the surrounding scroll viewer by `Delta` × 5 / 6. One wheel notch of 120 moves
        /// 100 px, and a positive delta (wheel away from the user) scrolls up.
        /// </summary>
        private void gridFloorTable_PreviewMouseWheel(object sender, System.Windows.Input.MouseWheelEventArgs e)
        {
            int delta = e.Delta;

            double scrollAmount = 5;
            double newOffset = scrollGridFloorTable.VerticalOffset - delta * scrollAmount / 6;
            scrollGridFloorTable.ScrollToVerticalOffset(newOffset);
        }

        /// <summary>
        /// Delete on a language cell first stops any playback and clears the current file, then
        /// removes the row's voice file for that language. Other keys and cells pass through.
        /// </summary>
        private void gridFloorTable_PreviewKeyDown(object sender, System.Windows.Input.KeyEventArgs e)
        {
            if (e.Key == Key.Delete)
            {
                DataGridCell clickedCell = null;
                DataGridRow clickedRow = (sender as DataGrid).GetClickedRow(e, out clickedCell);
                if (clickedRow == null || clickedCell == null || clickedCell.Column == null ||
                    clickedCell.Column.Header == null)
                    return;

                string col = clickedCell.Column.Header.ToString();
                if (!(col == "EN" || col == "IT" || col == "FR" || col == "DE" || col == "RU" ||
                        col == "ES" || col == "PT" || col == "CZ"))
                    return;

                FloorTableItem item = clickedRow.DataContext as FloorTableItem;
                if (item == null)
                    return;

                try
                {
                    TFTDisplayEditor_7_inches.Audio.AudioUtilities.StopWave();
                    _SetCurrentAudioFile("");
                    item.RemoveVoiceFile(col);
                }
                catch
                {
                }
            }
        }

        /// <summary>
        /// `UpdateLayout` runs first so the layout rows report current heights. The group boxes
        /// take the heights of layout rows 0 and 2, and a zero height (not measured yet) leaves
        /// them as they are. `GotFocus` bubbles, so focus moving inside the tab runs this too.
        /// </summary>
        private void tabFloorTable_GotFocus(object sender, RoutedEventArgs e)
        {
            try
            {
                gsFloorTableServicesSplitter.UpdateLayout();
                if (tabFloorTableLayoutGrid.RowDefinitions[0].ActualHeight > 0)
                {
                    groupBoxFloorTable.Height = tabFloorTableLayoutGrid.RowDefinitions[0].ActualHeight;
                    groupBoxServiceMessages.Height = tabFloorTableLayoutGrid.RowDefinitions[2].ActualHeight;
                }
            }
            catch
            { }

            AdjustFloorTableColumnWidths();
            AdjustServiceMessagesColumnWidths();
        }


        /// <summary>
        /// `LayoutUpdated` is raised very often, so columns are refitted only while one of the
        /// header splitters is being dragged.
        /// </summary>
        private void gsFloorTableGridSplitter_LayoutUpdated(object sender, EventArgs e)
        {
            if (gsFloorDescColumn.IsDragging ||
                gsFloorImageIndexColumn.IsDragging ||
                gsFirstFloor.IsDragging ||
                gsSynthMsg0.IsDragging ||
                gsSynthMsg1.IsDragging ||
                gsSynthMsg2.IsDragging ||
                gsSynthMsg3.IsDragging ||
                gsSynthMsg4.IsDragging ||
                gsSynthMsg5.IsDragging ||
                gsSynthMsg6.IsDragging ||
                gsSynthMsg7.IsDragging)
            {
                AdjustFloorTableColumnWidths();
            }
        }

        /// <summary>
        /// Copies the widths of the header grid's columns onto the data grid's columns. Headers sit
        /// at even indexes: message 0, image index 2, description 4 and languages from 6. When the
        /// description is hidden, its column gets width 0 and the languages start at 4.
        /// </summary>
        private void AdjustFloorTableColumnWidths()
        {
            // `MaxWidth` keeps the header grid within the scroll viewer's width.
            gridFloorTableColumnHeaders.MaxWidth = scrollGridFloorTable.ActualWidth;

            gridFloorMessageColumn.Width = gridFloorTableColumnHeaders.ColumnDefinitions[0].ActualWidth + 1;

            gridFloorImageIndex.Width = gridFloorTableColumnHeaders.ColumnDefinitions[2].ActualWidth + 1;

            int currHeaderIndex = 6;
            if (gridFloorDescription.Visibility == System.Windows.Visibility.Visible)
                gridFloorDescription.Width = gridFloorTableColumnHeaders.ColumnDefinitions[4].ActualWidth + 2;
            else 
            {
                gridFloorDescription.Width = 0;
                currHeaderIndex = 4;
            }
            _AdjustFloorTableColumnWidth(gridFloorSynthWav0, btnToggleVoicerEn, ref currHeaderIndex);
            _AdjustFloorTableColumnWidth(gridFloorSynthWav1, btnToggleVoicerIt, ref currHeaderIndex);
            _AdjustFloorTableColumnWidth(gridFloorSynthWav2, btnToggleVoicerFr, ref currHeaderIndex);
            _AdjustFloorTableColumnWidth(gridFloorSynthWav3, btnToggleVoicerDe, ref currHeaderIndex);
            _AdjustFloorTableColumnWidth(gridFloorSynthWav4, btnToggleVoicerRu, ref currHeaderIndex);
            _AdjustFloorTableColumnWidth(gridFloorSynthWav5, btnToggleVoicerEs, ref currHeaderIndex);
            _AdjustFloorTableColumnWidth(gridFloorSynthWav6, btnToggleVoicerPt, ref currHeaderIndex);
            _AdjustFloorTableColumnWidth(gridFloorSynthWav7, btnToggleVoicerCz, ref currHeaderIndex);

        }
        
        /// <summary>
        /// Only a language whose toggle is checked takes a header column and moves the index on by
        /// 2. With EN unchecked and IT checked, IT takes column 6. An unchecked column keeps its
        /// width, and an index past the header count stops all further fitting.
        /// </summary>
        private void _AdjustFloorTableColumnWidth(DataGridColumn column, MenuItem relatedToggleButton, ref int currHeaderIndex)
        {
            if (relatedToggleButton.IsChecked && currHeaderIndex < gridFloorTableColumnHeaders.ColumnDefinitions.Count)
            {
                column.Width = gridFloorTableColumnHeaders.ColumnDefinitions[currHeaderIndex].ActualWidth + 2;
                currHeaderIndex += 2;
            }
        }
        
        /// <summary>
        /// The two tables follow the dragged splitter between them, using the same rows as
        /// `tabFloorTable_GotFocus`.
        /// </summary>
        private void gsFloorTableServicesSplitter_LayoutUpdated(object sender, EventArgs e)
        {
            if (gsFloorTableServicesSplitter.IsDragging)
            {
                groupBoxFloorTable.Height = tabFloorTableLayoutGrid.RowDefinitions[0].ActualHeight;
                groupBoxServiceMessages.Height = tabFloorTableLayoutGrid.RowDefinitions[2].ActualHeight;
            }
        }

        /// <summary>
        /// The spinner shifts the floor items by one in its direction, if the table allows it. Only
        /// at resolution TFT43P is the service table shifted too and the image combos rebuilt.
        /// </summary>
        private void spinFirstFloor_Spin(object sender, Xceed.Wpf.Toolkit.SpinEventArgs e)
        {
            bool shiftAlsoServiceTable = false;
            if (Properties.Settings.Default.Resolution == "TFT43P")
                shiftAlsoServiceTable = true;

            if (e.Direction == Xceed.Wpf.Toolkit.SpinDirection.Increase)
            {
                if (Global.FloorTable.IsIncreasable)
                    Global.FloorTable.ShiftItemsForward(shiftAlsoServiceTable);
            }
            else if (e.Direction == Xceed.Wpf.Toolkit.SpinDirection.Decrease)
            {
                if (Global.FloorTable.IsDecreasable)
                    Global.FloorTable.ShiftItemsBack(shiftAlsoServiceTable);
            }

            if (shiftAlsoServiceTable)
                UpdateFloorTableImageIndexesCombos();
        }

        /// <summary>
        /// Rebuilds every row's image-index list from the background rect, then drops choices that
        /// are no longer offered. With `MinIdx` 0, `MaxIdx` 3 and images "a", "", "b", "c", the
        /// list is "0", "2", "3" and the no-image caption. A row set to 1 is then reset to 20.
        /// </summary>
        public void UpdateFloorTableImageIndexesCombos()
        {
            foreach (FloorTableItem item in Global.FloorTable.Items)
            {
                try
                {
                    item.ImageIndexes.Clear();

                    // The bounds are inclusive, and indexes with an empty image name are not
                    // offered.
                    for (int i = groupMainScreen.BackGroundRect.MinIdx; i <
                        groupMainScreen.BackGroundRect.MaxIdx + 1; i++)
                    {
                        if (groupMainScreen.BackGroundRect.Images[i] != "")
                            item.ImageIndexes.Add(i.ToString());
                    }

                    item.ImageIndexes.Add(Global.NO_IMAGE_CAPTION);
                }
                catch (Exception exp)
                {
                    string errMsg = exp.Message;
                }
            }

            // This runs as a second pass, so every list is complete before any row's index is
            // tested against its own list. An error in one row doesn't stop the others.
            foreach (FloorTableItem item in Global.FloorTable.Items)
            {
                try
                {
                    if (item.FloorImageIndex != 20)
                    {
                        if (!item.ImageIndexes.Contains(item.FloorImageIndex.ToString()))
                            item.FloorImageIndex = 20;
                    }
                }
                catch (Exception exp)
                {
                    string errMsg = exp.Message;
                }
            }
        }

        /// <summary>
        /// The only place that sets `m_SelectedFileAudioPath`. A null, empty or nonexistent path
        /// becomes "" and disables the play button. The status label shows the resulting path
        /// either way.
        /// </summary>
        private void _SetCurrentAudioFile(string audioFilePath)
        {
            if (audioFilePath != null && audioFilePath != "" && File.Exists(audioFilePath))
            {
                m_SelectedFileAudioPath = audioFilePath;
                btnStartAudio.IsEnabled = true;
            }
            else
            {
                m_SelectedFileAudioPath = "";
                btnStartAudio.IsEnabled = false;
            }
            statusLabel.Text = m_SelectedFileAudioPath;
            statusLabel.Refresh();
        }

        /// <summary>
        /// Formats the playing file and the elapsed time as hh:mm:ss, so 3725 s gives 01:02:05.
        /// `TimeSpan.Hours` stays within 0–23, so whole days are not shown.
        /// </summary>
        public void AppendTimeElapsedToStatusLabel(int secondsElapsed)
        {
            TimeSpan tspan = TimeSpan.FromSeconds(secondsElapsed);
            statusLabel.Text = string.Format("{0} [Playing: {1:D2}:{2:D2}:{3:D2}]", 
                TFTDisplayEditor_7_inches.Audio.AudioUtilities.PlayingFilePath,
                tspan.Hours, tspan.Minutes, tspan.Seconds);
            statusLabel.Refresh();
        }
        
        /// <summary>
        /// Mirrors `gridFloorTable_CurrentCellChanged` for service messages: the column header
        /// picks the language whose voice file becomes current.
        /// </summary>
        private void gridServiceMessages_CurrentCellChanged(object sender, EventArgs e)
        {
            DataGrid grid = sender as DataGrid;
            if (grid != null && grid.CurrentCell != null && grid.CurrentCell.Column != null &&
                grid.CurrentCell.Column.Header != null && grid.CurrentCell.Item is ServiceMessage)
            {
                _SetCurrentAudioFile((grid.CurrentCell.Item as ServiceMessage).GetVoiceFile(grid.CurrentCell.Column.Header.ToString()));
            }
        }

        /// <summary>
        /// Service messages keep their grid and row container, the same way floor items do in
        /// `gridFloorTable_LoadingRow`.
        /// </summary>
        private void gridServiceMessages_LoadingRow(object sender, DataGridRowEventArgs e)
        {
            ServiceMessage item = e.Row.DataContext as ServiceMessage;
            if (item != null)
            {
                item.RelatedGrid = sender as DataGrid;
                item.RelatedGridRow = e.Row;
            }
        }

        /// <summary>
        /// As for the floor table, language cells hold voice files and are never edited in place.
        /// </summary>
        private void gridServiceMessages_BeginningEdit(object sender, DataGridBeginningEditEventArgs e)
        {
            if (e.Column == null || e.Column.Header == null) return;
            var col = e.Column.Header.ToString();
            if (!(col == "EN" || col == "IT" || col == "FR" || col == "DE" || col == "RU" ||
                col == "ES" || col == "PT" || col == "CZ"))
                return;

            e.Cancel = true;
        }

        /// <summary>
        /// Same steps as the floor table's double-click: fade out the preview, let the message
        /// choose a voice file for the column's language, and make it current.
        /// </summary>
        private void gridServiceMessages_MouseDoubleClick(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            DataGridCell clickedCell = null;
            DataGridRow clickedRow = (sender as DataGrid).GetClickedRow(e, out clickedCell);
            if (clickedRow == null || clickedCell == null || clickedCell.Column == null ||
                clickedCell.Column.Header == null)
                return;

            var col = clickedCell.Column.Header.ToString();
            if (!(col == "EN" || col == "IT" || col == "FR" || col == "DE" || col == "RU" ||
                    col == "ES" || col == "PT" || col == "CZ"))
                return;

            ServiceMessage item = clickedRow.DataContext as ServiceMessage;
            if (item == null)
                return;

            if (m_wndPreview != null)
                m_wndPreview.HideSlow();

            try
            {
                string selectedFilePath = "";
                if (item.SelectVoiceFile((string)(clickedCell.Column.Header), out selectedFilePath))
                    _SetCurrentAudioFile(selectedFilePath);
            }
            catch
            {
                _SetCurrentAudioFile("");
            }
        }

        /// <summary>
        /// Same scroll step as the floor table, on the service messages' own scroll viewer: 120 of
        /// delta scrolls 100 px.
        /// </summary>
        private void gridServiceMessages_PreviewMouseWheel(object sender, System.Windows.Input.MouseWheelEventArgs e)
        {
            int delta = e.Delta;

            double scrollAmount = 5;
            double newOffset = scrollGridServiceMessages.VerticalOffset - delta * scrollAmount / 6;
            scrollGridServiceMessages.ScrollToVerticalOffset(newOffset);
        }

        /// <summary>
        /// `GotFocus` bubbles from the cells, so the columns are refitted whenever focus enters the
        /// grid.
        /// </summary>
        private void gridServiceMessages_GotFocus(object sender, RoutedEventArgs e)
        {
            AdjustServiceMessagesColumnWidths();
        }

        /// <summary>
        /// Delete on a language cell stops playback, clears the current file and removes the
        /// message's voice file for that language.
        /// </summary>
        private void gridServiceMessages_PreviewKeyDown(object sender, System.Windows.Input.KeyEventArgs e)
        {
            if (e.Key == Key.Delete)
            {
                DataGridCell clickedCell = null;
                DataGridRow clickedRow = (sender as DataGrid).GetClickedRow(e, out clickedCell);
                if (clickedRow == null || clickedCell == null || clickedCell.Column == null ||
                    clickedCell.Column.Header == null)
                    return;

                var col = clickedCell.Column.Header.ToString();
                if (!(col == "EN" || col == "IT" || col == "FR" || col == "DE" || col == "RU" ||
                        col == "ES" || col == "PT" || col == "CZ"))
                    return;

                ServiceMessage item = clickedRow.DataContext as ServiceMessage;
                if (item == null)
                    return;

                try
                {
                    TFTDisplayEditor_7_inches.Audio.AudioUtilities.StopWave();
                    _SetCurrentAudioFile("");
                    item.RemoveVoiceFile(col);
                }
                catch
                {
                }
            }
        }

        private void gridServiceMessages_KeyDown(object sender, System.Windows.Input.KeyEventArgs e)
        {
            
        }



        /// <summary>
        /// As for the floor table, columns are refitted only while one of these header splitters is
        /// being dragged.
        /// </summary>
        private void gsServiceMessages_LayoutUpdated(object sender, EventArgs e)
        {
            if (gsServMsgDescColumn.IsDragging ||
                gsSynthServMsg0.IsDragging ||
                gsSynthServMsg1.IsDragging ||
                gsSynthServMsg2.IsDragging ||
                gsSynthServMsg3.IsDragging ||
                gsSynthServMsg4.IsDragging ||
                gsSynthServMsg5.IsDragging ||
                gsSynthServMsg6.IsDragging ||
                gsSynthServMsg7.IsDragging)
            {
                AdjustServiceMessagesColumnWidths();
            }
        }
    }
}
