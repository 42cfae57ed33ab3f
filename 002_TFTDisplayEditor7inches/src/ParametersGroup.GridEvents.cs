/*
 * Handles events from the parameter DataGrid and its nested detail grids, and keeps each
 * TargetDisplayParameter tied to the row that shows it. Row loading stores the grid and row on the
 * parameter and sets its style, margin and visibility. A selection change sends the chosen item's
 * Index into the preview state of its display rect, clears selection in the other grids and
 * redraws the picture. Mouse and key handlers clear m_bToolbarSynched, so the next selection syncs
 * the toolbar once. m_AutoDeselectingGridRows stops the selection handler from reacting while
 * DeselectAllGridRows clears rows.
 */
using System;
using System.ComponentModel;
using System.Linq;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using Xceed.Wpf.Toolkit;
using TFTDisplayEditor_7_inches.DisplayRects;
using TFTDisplayEditor_7_inches.DisplayRects.Image;
using TFTDisplayEditor_7_inches.DisplayRects.Text;
using TFTDisplayEditor_7_inches.Properties;
using LordaLia.Drawing.DisplayRects;
using LordaLia.Wpf.Controls;
using DataGrid = System.Windows.Controls.DataGrid;
using DataGridRow = System.Windows.Controls.DataGridRow;
using DataGridCell = System.Windows.Controls.DataGridCell;
using DataGridCellInfo = System.Windows.Controls.DataGridCellInfo;
using DataGridRowEventArgs = System.Windows.Controls.DataGridRowEventArgs;
using DataGridBeginningEditEventArgs = System.Windows.Controls.DataGridBeginningEditEventArgs;
using DataGridCellEditEndingEventArgs = System.Windows.Controls.DataGridCellEditEndingEventArgs;
using DataGridRowEditEndingEventArgs = System.Windows.Controls.DataGridRowEditEndingEventArgs;
using SelectedCellsChangedEventArgs = System.Windows.Controls.SelectedCellsChangedEventArgs;
using DataGridRowDetailsEventArgs = System.Windows.Controls.DataGridRowDetailsEventArgs;

namespace TFTDisplayEditor_7_inches
{
	/// <summary>
	/// Interaction logic for ParametersGroup.xaml
	/// </summary>
	public partial class ParametersGroup : UserControl
	{
		/// <summary>
		/// The spinner's DataContext is the parameter to step. "++" or "--" is assigned to Value
		/// and then "{REFRESH}" is assigned. The old value is kept for undo only if Value reads
		/// back different after the step.
		/// </summary>
		private void gridPropsSpinner_Spin(object sender, SpinEventArgs e)
		{

			var pointer = (sender as ButtonSpinner);
			var spinner = pointer.DataContext as TargetDisplayParameter;
			string oldValue = null;
			if (spinner != null)
			{
				bool isSemaphoreOrLevel = false;
				if (spinner.RelatedDisplayRect != null)
				{
					// For the two floor message items, SkipValueChangedCheck is set before
					// stepping. The handler then returns after the refresh, so no undo entry is
					// recorded for them.
					if (spinner.RelatedDisplayRect.ItemName == DisplayItem.FloorMessage ||
						spinner.RelatedDisplayRect.ItemName == DisplayItem.FloorDecriptionMessage)
					{
						spinner.SkipValueChangedCheck = true;
						isSemaphoreOrLevel = true;
					}
				}
				if (e.Direction == SpinDirection.Increase)
				{
					var old = spinner.Value;
					spinner.Value = "++";
					if (spinner.Value != old)
					{
						oldValue = old;
					}
				}
				else
				{
					var old = spinner.Value;
					spinner.Value = "--";
					if (spinner.Value != old)
					{
						oldValue = old;
					}
				}
				spinner.Value = "{REFRESH}";
				if (isSemaphoreOrLevel)
				{
					e.Handled = true;
					return;
				}
			}
			// No undo entry is made while the main window is restoring an action, or when the
			// DataContext was not a parameter, since oldValue is then still null.
			if (!Global.AppMainWindow.IsRestoringAction)
			{
				if (oldValue != null)
				{
					Global.AppMainWindow.UndoRedoBackupAction(spinner, oldValue);
				}
			}
		}

		/// <summary>
		/// Each time a row loads, its parameter gets the current grid and row. DeselectAllGridRows,
		/// the width fitting and the IsJustAdded handling all work through these references.
		/// </summary>
		private void gridProperties_LoadingRow(object sender, DataGridRowEventArgs e)
		{
			var spinner = ((FrameworkElement)e.Row).DataContext as TargetDisplayParameter;
			if (spinner != null)
			{
				spinner.RelatedGrid = sender as DataGrid;
				spinner.RelatedGridRow = e.Row;
				if (spinner.PropertyType == TargetDisplayParameter.PropertyTypes.TextMultiLine)
				{
					spinner.SetTooltip(Global.Strings("ShiftForNewline"));
				}
				e.Row.Foreground = spinner.ParameterFontStyle.Color;
				e.Row.FontWeight = spinner.ParameterFontStyle.Weight;
				try
				{
					if (spinner.PropertyName == TargetDisplayParameter.PropertyNames.Image)
					{
						e.Row.ToolTip = spinner.Value;
					}
				}
				catch { }
				try
				{
					if (spinner.PropertyName == TargetDisplayParameter.PropertyNames.MediaFile)
					{
						e.Row.ToolTip = spinner.Value;
					}
				}
				catch { }
				try
				{
					// IsJustAdded is cleared before the row is selected, scrolled into view and
					// expanded, so this happens only on the first load after adding.
					if (spinner.IsJustAdded)
					{
						spinner.IsJustAdded = false;
						spinner.RelatedGridRow.IsSelected = true;
						spinner.RelatedGridRow.BringIntoView();
						spinner.Expand();
					}
				}
				catch { }
				// Visibility starts as Visible. Members of a field group then follow the group's
				// IsExpanded. Parameters with no Parent get a -12 left margin and all others get
				// 0. A hidden parameter is collapsed unless the ShowHiddenParams setting is on.
				e.Row.Visibility = Visibility.Visible;
				if (spinner.ParentFieldGroup != null)
				{
					e.Row.Visibility = spinner.ParentFieldGroup.IsExpanded ? Visibility.Visible : Visibility.Collapsed;
					spinner.Margin = new Thickness(0, 0, 0, 0);
				}
				else if (spinner.Parent == null)
				{
					spinner.Margin = new Thickness(-12, 0, 0, 0);
				}
				else if (spinner.Parent != null)
				{
					spinner.Margin = new Thickness(0, 0, 0, 0);
				}
				try
				{
					if (spinner.IsHidden && !Settings.Default.ShowHiddenParams)
					{
						e.Row.Visibility = Visibility.Collapsed;
					}
				}
				catch { }
				FitGridsWidth();
			}
		}

		/// <summary>
		/// Home resets the selected value using the current LCD rotation, and Delete removes it.
		/// Both refit the grids and mark the key handled. Any other key clears m_bToolbarSynched.
		/// </summary>
		private void gridProperties_PreviewKeyDown(object sender, System.Windows.Input.KeyEventArgs e)
		{
			if (e.Key == Key.Home)
			{
				ResetSelectedValue(m_Parent.groupMainScreen.Mode.LCDRotation);
				FitGridsWidth();
				e.Handled = true;
				return;
			}
			if (e.Key == Key.Delete)
			{
				DeleteSelectedValue();
				FitGridsWidth();
				e.Handled = true;
				return;
			}
			m_bToolbarSynched = false;
		}

		/// <summary>
		/// Editing is cancelled for read-only and DoubleClick-type parameters. If the row's
		/// DataContext is not a TargetDisplayParameter, spinner is null, the exception is caught
		/// and the edit is cancelled too.
		/// </summary>
		private void gridProperties_BeginningEdit(object sender, DataGridBeginningEditEventArgs e)
		{
			var spinner = ((FrameworkElement)e.Row).DataContext as TargetDisplayParameter;
			try
			{
				if (spinner.IsReadOnly || spinner.PropertyType == TargetDisplayParameter.PropertyTypes.DoubleClick)
				{
					e.Cancel = true;
				}
			}
			catch
			{
				e.Cancel = true;
			}
		}

		/// <summary>
		/// This handler acts only when Environment.Version.Major is below 4. On version 4 and
		/// later, RowEditEnding sets IsEditingFromDataGrid instead.
		/// </summary>
		private void gridProperties_CellEditEnding(object sender, DataGridCellEditEndingEventArgs e)
		{
			if (Environment.Version.Major >= 4)
			{
				return;
			}
			var spinner = ((FrameworkElement)e.Row).DataContext as TargetDisplayParameter;
			if (spinner.PropertyType == TargetDisplayParameter.PropertyTypes.Text ||
				spinner.PropertyType == TargetDisplayParameter.PropertyTypes.TextMultiLine)
			{
				spinner.IsEditingFromDataGrid = true;
			}
		}

		private void gridProperties_RowEditEnding(object sender, DataGridRowEditEndingEventArgs e)
		{
			var spinner = ((FrameworkElement)e.Row).DataContext as TargetDisplayParameter;
			if (spinner.PropertyType == TargetDisplayParameter.PropertyTypes.Text ||
				spinner.PropertyType == TargetDisplayParameter.PropertyTypes.TextMultiLine)
			{
				if (Environment.Version.Major >= 4)
				{
					spinner.IsEditingFromDataGrid = true;
				}
			}
		}

		private void gridProperties_CurrentCellChanged(object sender, EventArgs e)
		{
		}

		private void gridProperties_SelectedCellsChanged(object sender, SelectedCellsChangedEventArgs e)
		{
		}

		/// <summary>
		/// Clearing the flag makes the next selection change call m_ToolbarButtonsSynchNeeded
		/// again.
		/// </summary>
		public void ResetToolBarIsSynched()
		{
			m_bToolbarSynched = false;
		}

		/// <summary>
		/// The level-1 and level-2 detail grids route to this handler as well. It returns at once
		/// while DeselectAllGridRows is clearing IsSelected on rows, so those changes are not
		/// treated as new selections.
		/// </summary>
		private void gridProperties_SelectionChanged(object sender, SelectionChangedEventArgs e)
		{
			if (m_AutoDeselectingGridRows)
			{
				return;
			}
			if (e.AddedItems != null)
			{
				if (e.AddedItems.Count > 0)
				{
					e.Handled = true;
					try
					{
						// If the first added item is not a TargetDisplayParameter, the exception
						// is caught and m_SelectedRect keeps its previous value.
						m_SelectedRect = (e.AddedItems[0] as TargetDisplayParameter).RelatedDisplayRect;
					}
					catch { }
					// A selected background image rect becomes the selected background. Otherwise
					// m_BackGround is used, unless the current selected background is a
					// BackgroundDisplayRect or DefaultUserBkGndImage.
					if (m_SelectedRect is BackgroundImageDisplayRect)
					{
						m_SelectedBackGround = m_SelectedRect as BackgroundImageDisplayRect;
					}
					else if (!(m_SelectedBackGround is BackgroundDisplayRect) &&
							 !(m_SelectedBackGround is DefaultUserBkGndImage))
					{
						m_SelectedBackGround = m_BackGround;
					}
					m_Picture.Invalidate();
					try
					{
						var selected = e.AddedItems[0] as TargetDisplayParameter;
						m_SelectedParameter = selected;
						if (selected != null)
						{
							// The toolbar is synced once per click or key, because the mouse and
							// key handlers clear this flag. Setting it here keeps later selection
							// events from the same action from syncing again. Exceptions from the
							// sync are caught and ignored.
							if (!m_bToolbarSynched)
							{
								m_bToolbarSynched = true;
								m_LastClickedRow = null;
								try
								{
									m_ToolbarButtonsSynchNeeded(selected);
								}
								catch (Exception ex)
								{
									var msg = ex.Message;
								}
							}
							// Every branch needs Index above -1. The index picks which image,
							// frame or text the preview shows.
							if (selected.RelatedDisplayRect is BackgroundDisplayRect && selected.Index > -1)
							{
								(selected.RelatedDisplayRect as BackgroundDisplayRect).SelectedImage = (short)selected.Index;
							}
							else if (selected.RelatedDisplayRect is AnimatedImageDisplayRect && selected.Index > -1)
							{
								var animatedImage = selected.RelatedDisplayRect as AnimatedImageDisplayRect;
								if (selected.Parent != null)
								{
									switch (selected.Parent.PropertyName)
									{
										case TargetDisplayParameter.PropertyNames.NumFramesUp:
											// Up-frame indexes are mapped to image indexes by
											// ImageIndexOfFrameUp. On TFT43P, a LiftState also
											// moves the LiftStateMessage text to the same index.
											// An exception, such as First finding no match, is
											// swallowed.
											animatedImage.SelectedImage = (short)animatedImage.ImageIndexOfFrameUp(selected.Index);
											animatedImage.AnimationDirection = AnimatedImageDisplayRect.LiftAnimationDirection.Up;
											if (animatedImage is LiftState && Settings.Default.Resolution == "TFT43P")
											{
												try
												{
													GenericMultiText textAnimated = (from p in m_TargetDisplayParameters where p.RelatedDisplayRect is GenericMultiText && p.RelatedDisplayRect.ItemName == DisplayItem.LiftStateMessage select p).First().RelatedDisplayRect as GenericMultiText;
													if (textAnimated != null)
													{
														textAnimated.SelectedText = (short)selected.Index;
													}
												}
												catch { }
											}
											break;
										case TargetDisplayParameter.PropertyNames.NumFramesDown:
											animatedImage.SelectedImage = (short)animatedImage.ImageIndexOfFrameDown(selected.Index);
											animatedImage.AnimationDirection = AnimatedImageDisplayRect.LiftAnimationDirection.Down;
											break;
										case TargetDisplayParameter.PropertyNames.NumStaticImages:
											animatedImage.SelectedImage = (short)animatedImage.ImageIndexOfStaticImage(selected.Index);
											// Static image 0 shows no direction, 1 shows Up and 2
											// shows Down. Any other index also shows None; for
											// example, Index 4 gives None.
											switch (selected.Index)
											{
												case 0:
													animatedImage.AnimationDirection = AnimatedImageDisplayRect.LiftAnimationDirection.None;
													break;
												case 1:
													animatedImage.AnimationDirection = AnimatedImageDisplayRect.LiftAnimationDirection.Up;
													break;
												case 2:
													animatedImage.AnimationDirection = AnimatedImageDisplayRect.LiftAnimationDirection.Down;
													break;
												default:
													animatedImage.AnimationDirection = AnimatedImageDisplayRect.LiftAnimationDirection.None;
													break;
											}
											break;
									}
								}
								// On TFT70P, a used LiftState copies its Index to the standard
								// LiftStateMessage text. If no such text exists, First throws and
								// the catch skips the update.
								if (Settings.Default.Resolution == "TFT70P" && selected.RelatedDisplayRect is LiftState && selected.RelatedDisplayRect.Used)
								{
									try
									{
										(m_StandardTextRects.First(p => p.ItemName == DisplayItem.LiftStateMessage)).SelectedText = (selected.RelatedDisplayRect as LiftState).Index;
									}
									catch
									{
									}
								}
								// Any animated-image selection with an Index, whatever its Parent,
								// ends by switching the main window's animation to this rect.
								m_Parent.SwitchAnimationTo(animatedImage);
							}
							else if (selected.RelatedDisplayRect is DateMsg && selected.Index > -1)
							{
								var dateMsg = selected.RelatedDisplayRect as DateMsg;
								// The parent's property name decides whether the index sets the
								// weekday or the month preview. Other parents leave dateMsg
								// unchanged.
								switch (selected.Parent.PropertyName)
								{
									case TargetDisplayParameter.PropertyNames.WeekdaysText:
										dateMsg.PreviewWeekdayIndex = selected.Index;
										break;
									case TargetDisplayParameter.PropertyNames.MonthsText:
										dateMsg.PreviewMonthIndex = selected.Index;
										break;
								}
							}
							else if (selected.RelatedDisplayRect is GenericMultiText && selected.Index > -1)
							{
								GenericMultiText gmt = selected.RelatedDisplayRect as GenericMultiText;
								// Only children of a PreviewTextCount entry set the shown text. On
								// TFT43P, the LiftStateMessage text also sets the first
								// LiftState's image to the same index, the reverse of the frame-up
								// case above.
								if (selected.Parent.PropertyName == TargetDisplayParameter.PropertyNames.PreviewTextCount)
								{
									gmt.SelectedText = selected.Index;
									if (Settings.Default.Resolution == "TFT43P" &&
										gmt.ItemName == DisplayItem.LiftStateMessage )
									{
										try
										{
											m_LiftStates[0].SelectedImage = (short)selected.Index;
										}
										catch { }
									}
								}
							}
							else if (selected.RelatedDisplayRect is GenericTwoStateText && selected.Index > -1)
							{
								GenericTwoStateText gtt = selected.RelatedDisplayRect as GenericTwoStateText;
								// A two-state text takes the index from a child of
								// PreviewTextCount or from a PreviewText entry itself.
								if (selected.Parent.PropertyName == TargetDisplayParameter.PropertyNames.PreviewTextCount ||
									selected.PropertyName == TargetDisplayParameter.PropertyNames.PreviewText)
								{
									gtt.SelectedText = selected.Index;
								}
							}
							else if (selected.RelatedDisplayRect is PlayListDisplayRect && selected.Index > -1)
							{
								var playlist = selected.RelatedDisplayRect as PlayListDisplayRect;
								playlist.SelectedImage = (short)selected.Index;
								// If the playlist is already playing, the newly selected media
								// file is played on m_Picture at once.
								if (playlist.IsPlaying)
								{
									playlist.PlaySelectedMediaFile(m_Picture);
								}
							}
							// Rows in the other grids are cleared after the preview state is set,
							// under the m_AutoDeselectingGridRows guard.
							DeselectAllGridRows(selected);
						}
					}
					catch { }
					// When btnStartAnimation is disabled, the display is redrawn without
					// AnimatingRect. Otherwise the full display is drawn.
					if (Global.AppMainWindow.btnStartAnimation.IsEnabled)
					{
						DrawDisplay();
					}
					else
					{
						DrawDisplayWithout(AnimatingRect);
					}
				}
			}
		}

		/// <summary>
		/// Walks the top-level parameters, their Details and the Details of those, and clears
		/// IsSelected on their rows. A top-level entry whose direct Details contain par is skipped
		/// entirely. A second-level list that contains par keeps its rows. par's own row is never
		/// cleared.
		/// </summary>
		void DeselectAllGridRows(TargetDisplayParameter par)
		{
			try
			{
				m_AutoDeselectingGridRows = true;
				foreach (var d in m_TargetDisplayParameters)
				{
					if (d != par && !d.Details.Contains(par))
					{
						foreach (var i in d.Details)
						{
							if (i.Details != null)
							{
								if (!(i.Details.Contains(par)))
								{
									i.Details.ForEach(d2 =>
									{
										if (d2 != par && d2.RelatedGridRow != null)
										{
											d2.RelatedGridRow.IsSelected = false;
										}
									});
								}
							}
						}
						d.Details.ForEach(d1 =>
						{
							if (d1.RelatedGridRow != null)
							{
								d1.RelatedGridRow.IsSelected = false;
							}
						});
						d.RelatedGridRow.IsSelected = false;
					}
				}
			}
			catch { }
			// The flag is reset outside the try, so an exception during the walk cannot leave
			// selection handling blocked.
			m_AutoDeselectingGridRows = false;
		}

		private void gridPropsDetailsLev1_SelectionChanged(object sender, SelectionChangedEventArgs e)
		{
			gridProperties_SelectionChanged(sender, e);
		}

		private void gridPropsDetailsLev2_SelectionChanged(object sender, SelectionChangedEventArgs e)
		{
			gridProperties_SelectionChanged(sender, e);
		}

		private void gridProperties_LoadingRowDetails(object sender, DataGridRowDetailsEventArgs e)
		{
			// A nested grid is made by the row details template when a row is first expanded: its
			// columns and handlers are set here, before it binds to the Details of its row.
			DataGrid details = e.DetailsElement as DataGrid;
			// A grid that already has columns was set up on an earlier expansion. Skipping it
			// avoids adding columns and handlers twice.
			if (details == null || details.Columns.Count > 0)
				return;

			// Details of the top grid become level 1, and details of any other grid become level
			// 2.
			InitializePropertiesGrid(details, sender == gridProperties ? 1 : 2);
			details.SetBinding(ItemsControl.ItemsSourceProperty, new System.Windows.Data.Binding("Details"));
		}

		/// <summary>
		/// Each child grid gets the parent grid's ActualWidth minus 50. Its third column takes what
		/// is left after the first two, minus another 50. For example, parent 600 with columns of
		/// 40 and 200 gives a child width of 550 and a third column of 310.
		/// </summary>
		private void gridProperties_RowDetailsVisibilityChanged(object sender, DataGridRowDetailsEventArgs e)
		{
			var par = ((FrameworkElement)e.Row).DataContext as TargetDisplayParameter;
			if (par == null)
			{
				return;
			}
			if (par.Details != null)
			{
				foreach (var child in par.Details)
				{
					if (child.RelatedGrid != null)
					{
						child.RelatedGrid.Width = ((FrameworkElement)par.RelatedGrid).ActualWidth - 50;
						child.RelatedGrid.Columns[2].Width = ((FrameworkElement)par.RelatedGrid).ActualWidth - child.RelatedGrid.Columns[0].ActualWidth - child.RelatedGrid.Columns[1].ActualWidth - 50;
					}
				}
			}
			FitGridsWidth();
		}

		/// <summary>
		/// The clicked row is recorded and the sync flag cleared before the click changes the
		/// selection, so that selection syncs the toolbar.
		/// </summary>
		private void gridProperties_PreviewMouseDown(object sender, MouseButtonEventArgs e)
		{
			DataGridCell cell;
			var rw = (sender as DataGrid).GetClickedRow(e, out cell);
			m_LastClickedRow = rw;
			m_bToolbarSynched = false;
		}

		/// <summary>
		/// A click in the Icon column toggles expansion, but only for a row with Details or for a
		/// field group. Such rows refit the grids after any click.
		/// </summary>
		private void gridProperties_MouseLeftButtonUp(object sender, MouseButtonEventArgs e)
		{
			DataGridCell cell;
			var rw = (sender as DataGrid).GetClickedRow(e, out cell);
			if (rw != null)
			{
				if (((rw.DataContext as TargetDisplayParameter).Details != null && (rw.DataContext as TargetDisplayParameter).Details.Count > 0) ||
					(rw.DataContext is TargetDisplayFieldsGroup))
				{
					if (cell != null && cell.Column.Header.ToString() == "Icon")
					{
						(rw.DataContext as TargetDisplayParameter).ToggleExpansion();
					}
					FitGridsWidth();
				}
			}
			m_LastClickedRow = rw;
			m_bToolbarSynched = false;
		}

		/// <summary>
		/// A double-click on Description toggles expansion. PreviewText of a floor message opens
		/// the floor table for editing instead. Any other DoubleClick-type parameter is passed to
		/// ChangeDoubleClickProperty, and the display is redrawn with no selected rect.
		/// </summary>
		private void gridProperties_MouseDoubleClick(object sender, MouseButtonEventArgs e)
		{
			DataGridCell cell;
			var rw = (sender as DataGrid).GetClickedRow(e, out cell);
			if (rw == null)
			{
				return;
			}
			if (cell != null && cell.Column.Header.ToString() == "Description")
			{
				(rw.DataContext as TargetDisplayParameter).ToggleExpansion();
			}
			var clicked = rw.DataContext as TargetDisplayParameter;
			if (clicked == null)
			{
				return;
			}
			if (clicked.PropertyName == TargetDisplayParameter.PropertyNames.PreviewText && clicked.RelatedDisplayRect != null)
			{
				if (clicked.RelatedDisplayRect.ItemName == DisplayItem.FloorMessage ||
					clicked.RelatedDisplayRect.ItemName == DisplayItem.FloorDecriptionMessage)
				{
					// The text rect's Tag finds the matching floor table row. FloorMessage edits
					// column 0 and the description message edits column 2.
					var tag = (clicked.RelatedDisplayRect as GenericText).Tag;
					var col = 0;
					m_Parent.tabMain.SelectedItem = m_Parent.tabFloorTable;
					if (clicked.RelatedDisplayRect.ItemName == DisplayItem.FloorMessage)
					{
						col = 0;
					}
					else
					{
						col = 2;
					}
					var gr = m_Parent.gridFloorTable;
					var rwToEdit = gr.GetRow(tag);
					gr.Focus();
					rwToEdit.BringIntoView();
					rwToEdit.IsSelected = true;

					// BeginEdit edits the grid's current cell, so CurrentCell is set first. The
					// TextBox created by the edit is then focused and its text selected.
					gr.CurrentCell = new DataGridCellInfo(gr.Items[rwToEdit.GetIndex()], m_Parent.gridFloorTable.Columns[col]);
					gr.BeginEdit();
					var textBox = gr.GetCell(rwToEdit, col).GetVisualChild<TextBox>();
					if (textBox != null)
					{
						textBox.Focus();
						textBox.SelectAll();
					}
					e.Handled = true;
					return;
				}
			}
			if (clicked.PropertyType != TargetDisplayParameter.PropertyTypes.DoubleClick)
			{
				return;
			}
			ChangeDoubleClickProperty(clicked, rw);

			m_SelectedRect = null;
			DrawDisplay();
		}
	}
}
