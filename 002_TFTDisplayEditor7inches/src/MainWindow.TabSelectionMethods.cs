/*
 * Handles tab switching in the main window and the mouse, keyboard and in-place text editing on
 * the screen preview picture box. Changing tabs sets up the toolbar buttons. The rulers toggle
 * state is saved when the user leaves the editor tab and restored on return. In the preview,
 * MouseMove with no button pressed hit-tests the rects and records which border of the chosen rect
 * is near. MouseDown then begins a move or resize on that rect or on its whole group, MouseMove
 * applies it while dragging, and MouseUp records undo, ends the operation and redraws. Fields such
 * as m_bOnBorder, m_IsDraggingRect, m_BackupRect and m_IsStartedGroupMoving carry state from one
 * handler to the next, so the handlers rely on being called in that order.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Controls;

using System.Windows.Input;
using System.Windows;
using System.Drawing;

using LordaLia.Drawing.DisplayRects;

namespace TFTDisplayEditor_7_inches
{
	public partial class MainWindow : Window
	{

		/// <summary>
		/// Sets up the toolbar for the newly selected tab. The editor tab, only when a screen is
		/// selected, shows the animation and playlist controls and restores the rulers toggle. The
		/// floor table tab shows the audio controls. Any other tab hides both sets and disables
		/// undo and redo. The rulers choice is captured only on the first switch away from the
		/// editor, so moving between two non-editor tabs never overwrites it with the forced false.
		/// </summary>
		private void tabMain_SelectionChanged( object sender, SelectionChangedEventArgs e )
		{
			// Selection changes routed up from controls inside the tabs are ignored; only changes
			// raised by a TabControl go on.
			if ( !( e.OriginalSource is TabControl ) ) return;

			// The wait cursor is cleared again at the end of the handler, after the toolbar sync.
			_SetWaitCursor ( true );

			// AddedItems[0] is the tab just selected; the preview window is hidden whenever that
			// tab is not the floor table.
			if ( e.AddedItems[0] != tabFloorTable && m_wndPreview != null ) m_wndPreview.HideSlow ();
			// Disabled by default here; only the floor table branch turns it back on.
			btnChooseVoicerLangColumns.IsEnabled = false;

			if ( tabMain.SelectedItem == tabMainEditor && m_SelectedScreen != null )
			{
				btnStartAnimation.Visibility = Visibility.Visible;
				btnStopAnimation.Visibility = Visibility.Visible;
				btnStartAudio.IsEnabled = false;
				btnStopAudio.IsEnabled = false;
				btnStartAudio.Visibility = Visibility.Collapsed;
				btnStopAudio.Visibility = Visibility.Collapsed;
				btnStartPlayList.Visibility = Visibility.Visible;
				btnStopPlayList.Visibility = Visibility.Visible;
				btnToggleEnableRulers.IsEnabled = true;
				// Restores the toggle from the stored choice, then clears the saved flag so the
				// next switch away captures the choice again.
				btnToggleEnableRulers.IsChecked = m_AreRulersEnabled;
				m_AreRulersEnabledSaved = false;

				// In this branch undo and redo are only ever enabled, never disabled, so with
				// empty stacks the buttons keep their previous state.
				if ( m_UndoableActions != null && m_UndoableActions.Count > 0 )
				{
					btnUndo.IsEnabled = true;
				}

				if ( m_RedoableActions != null && m_RedoableActions.Count > 0 )
				{
					btnRedo.IsEnabled = true;
				}

				m_SelectedScreen.DrawDisplay();
			}
			else if ( tabMain.SelectedItem == tabFloorTable )
			{
				StopAnimation ( false );
				btnStartAnimation.Visibility = Visibility.Collapsed;
				btnStopAnimation.Visibility = Visibility.Collapsed;
				btnStartAudio.Visibility = Visibility.Visible;
				btnStopAudio.Visibility = Visibility.Visible;
				btnStartAudio.IsEnabled = true;
				btnStopAudio.IsEnabled = false;
				// Reuses the stop-playlist click handler with null sender and arguments.
				btnStopPlayList_Click ( null, null );
				btnStartPlayList.Visibility = Visibility.Collapsed;
				btnStopPlayList.Visibility = Visibility.Collapsed;
				// Captures the user's rulers choice before the toggle is forced off; skipped when
				// an earlier switch away already captured it.
				if ( !m_AreRulersEnabledSaved ) m_AreRulersEnabled = btnToggleEnableRulers.IsChecked.Value;
				m_AreRulersEnabledSaved = true;
				btnToggleEnableRulers.IsEnabled = false;
				btnToggleEnableRulers.IsChecked = false;
				btnChooseVoicerLangColumns.IsEnabled = true;

				if ( m_UndoableActions != null && m_UndoableActions.Count > 0 )
				{
					btnUndo.IsEnabled = true;
				}

				if ( m_RedoableActions != null && m_RedoableActions.Count > 0 )
				{
					btnRedo.IsEnabled = true;
				}
			}
			else
			{
				StopAnimation ( false );
				btnStartAudio.IsEnabled = false;
				btnStopAudio.IsEnabled = false;
				btnStartAnimation.Visibility = Visibility.Visible;
				btnStopAnimation.Visibility = Visibility.Visible;
				btnStartAudio.Visibility = Visibility.Collapsed;
				btnStopAudio.Visibility = Visibility.Collapsed;
				btnStopPlayList_Click ( null, null );
				btnStartPlayList.Visibility = Visibility.Collapsed;
				btnStopPlayList.Visibility = Visibility.Collapsed;
				if ( !m_AreRulersEnabledSaved ) m_AreRulersEnabled = btnToggleEnableRulers.IsChecked.Value;
				m_AreRulersEnabledSaved = true;
				btnToggleEnableRulers.IsEnabled = false;
				btnToggleEnableRulers.IsChecked = false;
				btnUndo.IsEnabled = false;
				btnRedo.IsEnabled = false;

				// Only the TFT28P resolution setting disables cboExpProjNum; any other value
				// enables it.
				if ( TFTDisplayEditor_7_inches.Properties.Settings.Default.Resolution == "TFT28P" )
					cboExpProjNum.IsEnabled = false;
				else
					cboExpProjNum.IsEnabled = true;
			}

			// The try also covers m_SelectedScreen being null on the non-editor tabs; any
			// exception is discarded so the wait cursor below is still reset.
			try
			{
				SynchToolbarButtons ( m_SelectedScreen.SelectedParameter );
			}
			catch { }
			_SetWaitCursor ( false );
		}

		#region Editing WPF Textbox of Text and PreviewText with Format "_"

		/// <summary>
		/// Maps the rect's alignment to the WPF one; any value other than Left, Center or Right
		/// falls back to Left.
		/// </summary>
		private TextAlignment RectAlignment2TBoxAlignment ( TextDisplayRect.TextAlignments rectAlignment )
		{
			switch ( rectAlignment )
			{
				case TextDisplayRect.TextAlignments.Left: return TextAlignment.Left;
				case TextDisplayRect.TextAlignments.Center: return TextAlignment.Center;
				case TextDisplayRect.TextAlignments.Right: return TextAlignment.Right;
			}
			return TextAlignment.Left;
		}

		/// <summary>
		/// Commits an inline edit and does nothing when no overlay host is on the picture box. It
		/// first restores the real font colour, which picImage_DoubleClick kept in the text box Tag
		/// while the rect was drawn transparent. It then writes the text into the preview-text
		/// parameter, removes the host and refreshes the grid items and the display.
		/// </summary>
		private void UpdateTextFromView()
		{
			if ( m_TextBoxHost != null && picImage.Controls.Contains ( m_TextBoxHost ) )
			{
				m_EditingTextRect.FontColor = ( m_TextBoxHost.Child as System.Windows.Controls.TextBox ).Tag as SolidBrush;
				TargetDisplayParameter param = ExtractWrappingTextParamFromRect ();
				if ( param != null )
				{
					param.IsEditingFromDataGrid = true;
					string text = ( m_TextBoxHost.Child as System.Windows.Controls.TextBox ).Text;
					// The double-click fills an empty text with "_" so the box is visible. If the
					// stored value was empty and the box still holds just "_", an empty string is
					// written back. For example, value "" with text "_" gives "", while value ""
					// with text "_x" keeps "_x".
					if ( param.Value == "" && text == "_" ) text = "";
					param.Value = text;
				}
				picImage.Controls.Remove ( m_TextBoxHost );
				m_SelectedScreen.RefreshSelectedRectGridItems ( m_EditingTextRect );
				m_SelectedScreen.DrawDisplay();
			}
		}


		/// <summary>
		/// Finds the preview-text parameter for m_EditingTextRect among the details of the rect's
		/// wrapping parameter. It returns null when the wrapping parameter is not a
		/// TargetDisplayParameter or when nothing matches, because First throws on no match and the
		/// catch turns that into null.
		/// </summary>
		private TargetDisplayParameter ExtractWrappingTextParamFromRect()
		{
			TargetDisplayParameter param = m_EditingTextRect.WrappingDisplayParameter as TargetDisplayParameter;
			if ( param != null )
			{
				try
				{
					param = param.Details.First ( par => par.PropertyName == TargetDisplayParameter.PropertyNames.PreviewText
					                                     ||
					                                     par.PropertyName == TargetDisplayParameter.PropertyNames.PreviewTextCount );
				}
				catch { param = null; }

				// When the first match is a count, the parameter itself is one level down: among
				// the count's details, the PreviewText whose Index equals the rect's SelectedText.
				if ( param != null && param.PropertyName == TargetDisplayParameter.PropertyNames.PreviewTextCount )
				{
					try
					{
						param = param.Details.First ( par => par.PropertyName == TargetDisplayParameter.PropertyNames.PreviewText
						                                     && par.Index == m_EditingTextRect.SelectedText );
					}
					catch { param = null; }
				}
			}
			return param;
		}

		/// <summary>
		/// Starts in-place editing of the selected text rect by laying a WPF TextBox, inside an
		/// ElementHost, over the rect's view area. An overlay left from an earlier double-click is
		/// removed before the new one is built.
		/// </summary>
		private void picImage_DoubleClick( object sender, EventArgs e )
		{
			if ( m_SelectedScreen == null ) return;
			if ( !(m_SelectedScreen.SelectedRect is TextDisplayRect) ) return;

			if ( m_TextBoxHost != null && picImage.Controls.Contains ( m_TextBoxHost ) )
			{
				picImage.Controls.Remove ( m_TextBoxHost );
			}


			textRect = m_SelectedScreen.SelectedRect as TextDisplayRect;

			// Sums how far each channel is from 255. For example, white text gives 0 and
			// (240,240,240) gives 45. Above 30 the box gets a translucent white background;
			// near-white text gets a translucent dark one, so the typed text stays readable.
			double R255 = Math.Abs(255 - textRect.FontColor.Color.R);
			double G255 = Math.Abs(255 - textRect.FontColor.Color.G);
			double B255 = Math.Abs(255 - textRect.FontColor.Color.B);

			bool isHighIntensityColor = ( R255 + G255 + B255 > 30 );

			textBox = new
               System.Windows.Controls.TextBox()
               {
                    Text = textRect.get_PreviewText ( textRect.SelectedText ),
                    Background = new System.Windows.Media.SolidColorBrush( isHighIntensityColor ?
                                                                           System.Windows.Media.Color.FromArgb( 50, 255, 255, 255 ) :
                                                                           System.Windows.Media.Color.FromArgb( 50, 33, 33, 33 ) ),
                    BorderBrush = new System.Windows.Media.SolidColorBrush( System.Windows.Media.Colors.Transparent ),
                    BorderThickness = new Thickness ( 0 ),
						  FontFamily = new System.Windows.Media.FontFamily(textRect.FontStyle.FontFamily.Name),
		                FontSize = textRect.FontStyle.Size,
		                FontWeight = textRect.FontStyle.Bold ? System.Windows.FontWeights.Bold : System.Windows.FontWeights.Normal,
		                Foreground = new System.Windows.Media.SolidColorBrush( System.Windows.Media.Color.FromRgb( textRect.FontColor.Color.R,
		                                                                                                            textRect.FontColor.Color.G,
		                                                                                                            textRect.FontColor.Color.B ) ),
                    TextAlignment = RectAlignment2TBoxAlignment ( textRect.TextAlignment ),
                    IsUndoEnabled = true
               };


			// With millimetre rulers shown, the picture box content is offset by the ruler size on
			// both axes, so this margin is added to both Left and Top.
			int leftViewMargin = 0;
			if ( Initialization.EnableMillimiteredRulers ) leftViewMargin = Global.RulerSize;

			// The host sits one pixel inside the rect on every side, hence +1 on the position and
			// -2 on the size.
			m_TextBoxHost = new System.Windows.Forms.Integration.ElementHost
			{
				Left = textRect.ViewLeft + leftViewMargin + 1,
				Top = textRect.ViewTop + leftViewMargin + 1,
				Width = textRect.ViewWidth - 2,
				Height = textRect.ViewHeight - 2,
				Padding = new System.Windows.Forms.Padding ( 0 ),
				BackColorTransparent = true,
				Child = textBox
			};

			gr = m_SelectedScreen.Graphics;
			float marginX = 0, marginY = 0, fontHeight = 0;
			
			// Measures the rect's current text at 0° rotation; fontHeight comes back through ref
			// and becomes the box height below.
			var messageSize = textRect.GetTextMetrics43Inches ( ref gr,
				                                               StandardRotations._0deg,
				                                               ref marginX,
				                                               ref marginY,
				                                               ref fontHeight );
			// Three pixels of slack are added to the measured width and the result is capped at
			// the target display width, so a 120-pixel text gives a 123-pixel box.
			int messageWidth = messageSize.Width + 3;

			if ( messageWidth > Global.TargetDisplayResolution.Width ) messageWidth = Global.TargetDisplayResolution.Width;

			// Horizontal offset of the box inside the host: 0 for left alignment, half the
			// leftover width for center, and all of it for right. For example, with ViewWidth 200
			// and messageWidth 123, center gives Math.Round(38.5) = 38, because it rounds to even,
			// and right gives 77.
			double leftRelToRect = 0;
			if ( textRect.TextAlignment == TextDisplayRect.TextAlignments.Center )
			{
				leftRelToRect = (int)Math.Round ( 0.5 * ( textRect.ViewWidth - messageWidth ) );
			}
			else if ( textRect.TextAlignment == TextDisplayRect.TextAlignments.Right )
			{
				leftRelToRect = textRect.ViewWidth - messageWidth;
			}
			// The real font colour is kept in the box's Tag while the rect is drawn transparent,
			// so only the box's text shows; UpdateTextFromView puts the colour back from the Tag.
			textBox.Tag = textRect.FontColor;
			textRect.FontColor = new SolidBrush ( System.Drawing.Color.Transparent );

			m_SelectedScreen.RefreshDisplay ( textRect );

			// m_EditingTextRect is what UpdateTextFromView and ExtractWrappingTextParamFromRect
			// later work on.
			m_EditingTextRect = textRect;

			picImage.Controls.Add ( m_TextBoxHost );

			// The box sits at the bottom of the rect: its top margin is the rect height minus one
			// font line.
			double topRelToRect = textRect.ViewHeight - fontHeight;

			textBox.HorizontalAlignment = System.Windows.HorizontalAlignment.Left;
			textBox.VerticalAlignment = System.Windows.VerticalAlignment.Top;
			textBox.Margin = new System.Windows.Thickness ( leftRelToRect, topRelToRect, 0, 0 );
			textBox.Width = messageWidth;
			textBox.Height = fontHeight;
			// Selecting all the text lets the first keystroke replace it.
			textBox.Select ( 0, textBox.Text.Length );

			// Looked up once and captured by the KeyDown handler to tell whether the field is
			// multi-line.
			var param = ExtractWrappingTextParamFromRect ();
			// Enter commits the edit. A new line is allowed only for multi-line fields while Shift
			// is held. KeyUp clears AcceptsReturn again once Shift is no longer held.
			textBox.KeyDown += ( tbox, args ) =>
			{
				if ( param != null && param.PropertyType == TargetDisplayParameter.PropertyTypes.TextMultiLine )
				{
					if ( args.Key == Key.LeftShift || args.Key == System.Windows.Input.Key.RightShift ||
					     ( Keyboard.Modifiers & ModifierKeys.Shift ) != 0 )
						textBox.AcceptsReturn = true;
					else
						textBox.AcceptsReturn = false;
				}
				else
					textBox.AcceptsReturn = false;

				if ( args.Key == Key.Return && !textBox.AcceptsReturn )
				{
					UpdateTextFromView ();
				}
			};

			textBox.KeyUp += ( tbox, args ) =>
			{
				textBox.AcceptsReturn = textBox.AcceptsReturn && ( Keyboard.Modifiers & ModifierKeys.Shift ) != 0;
			};

			// Resizes and places the box again on every change, with the same slack, cap and
			// alignment rules as above, but measuring the box's live text instead of the rect's
			// stored text.
			textBox.TextChanged += ( tbox, args ) =>
			{
				messageSize = textRect.GetTextMetrics43Inches ( ref gr, StandardRotations._0deg,
				                                               ref marginX, ref marginY, ref fontHeight, textBox.Text );
				messageWidth = messageSize.Width + 3;
				if ( messageWidth > Global.TargetDisplayResolution.Width ) messageWidth = Global.TargetDisplayResolution.Width;

				leftRelToRect = 0;
				if ( textRect.TextAlignment == TextDisplayRect.TextAlignments.Center )
				{
					leftRelToRect = (int)Math.Round ( 0.5 * ( textRect.ViewWidth - messageWidth ) );
				}
				else if ( textRect.TextAlignment == TextDisplayRect.TextAlignments.Right )
				{
					leftRelToRect = textRect.ViewWidth - messageWidth;
				}
				topRelToRect = textRect.ViewHeight - fontHeight;

				textBox.Width = messageWidth;
				textBox.Height = fontHeight;
				textBox.Margin = new System.Windows.Thickness ( leftRelToRect, topRelToRect, 0, 0 );

			};

			// Set after TextChanged is attached, so the handler resizes the box for the
			// placeholder.
			if ( textBox.Text.Length < 1 ) textBox.Text = "_";
			textBox.VerticalScrollBarVisibility = System.Windows.Controls.ScrollBarVisibility.Disabled;
		}

		/// <summary>
		/// The arrow keys move the selected rect by one pixel, as a drag of the mouse would.
		/// </summary>
		private void picImage_KeyDown( object sender, System.Windows.Input.KeyEventArgs e )
		{
			// Does nothing while a project is loading, when nothing is selected, or for the
			// background image rect; dragging skips that rect as well.
			if ( m_bLoadingProject || m_SelectedScreen == null || m_SelectedScreen.SelectedRect == null ) return;
			if ( m_SelectedScreen.SelectedRect is TFTDisplayEditor_7_inches.DisplayRects.Image.BackgroundImageDisplayRect ) return;

			int dx = 0, dy = 0;
			switch ( e.Key )
			{
				case Key.Left: dx = -1; break;
				case Key.Right: dx = 1; break;
				case Key.Up: dy = -1; break;
				case Key.Down: dy = 1; break;
				default: return;
			}

			DisplayRect rect = m_SelectedScreen.SelectedRect;
			// The view rect before the move, used both to detect a change and as the undo state.
			Rectangle backupRect = rect.ViewRect;
			rect.BeginRectOperationFromView ( RectOperationsFromView.Move );
			// MouseOffset is set to the rect's own top-left corner, and MoveFromView gets that
			// corner shifted by one target pixel scaled by ViewZoom, the same call path a drag
			// uses. With ViewZoom 2, one Right press asks for a 2-pixel view move.
			rect.MouseOffset = new System.Drawing.Point ( rect.ViewLeft, rect.ViewTop );
			rect.MoveFromView ( new System.Drawing.Point ( rect.ViewLeft + (int)( dx * Global.ViewZoom ), rect.ViewTop + (int)( dy * Global.ViewZoom ) ) );
			rect.Overlaps ();
			rect.EndRectOperationFromView ();

			// Undo, change notification and redraw happen only when the view rect actually differs
			// from the backup.
			if ( rect.ViewRect != backupRect )
			{
				m_SelectedScreen.RefreshSelectedRectGridItems ( true, false );
				UndoRedoBackupAction( m_SelectedScreen.SelectedParameterFromRect, backupRect );
				SomeDocumentValueChanged( m_SelectedScreen.SelectedParameterFromRect );
				// When btnStartAnimation is enabled the whole display is redrawn; otherwise the
				// animating rect is left out of the redraw.
				if ( btnStartAnimation.IsEnabled ) m_SelectedScreen.DrawDisplay ();
				else m_SelectedScreen.DrawDisplayWithout ( m_SelectedScreen.AnimatingRect );
			}
			// Only the four arrow keys reach this point, so other keys and the early-return cases
			// keep their default handling.
			e.Handled = true;
		}

		#endregion

		#region Image Picture Box Events

		/// <summary>
		/// A click commits any inline text edit, resets the toolbar sync state and brings the
		/// selected rect's grid item into view, passing whether sender is null.
		/// </summary>
		public void picImage_Click( object sender, EventArgs e )
		{
			if ( m_SelectedScreen == null || m_SelectedScreen.SelectedRect == null ) return;

			UpdateTextFromView ();
			m_SelectedScreen.ResetToolBarIsSynched();

			m_SelectedScreen.BringIntoViewSelectRectGridItem ( sender == null );
		}


		/// <summary>
		/// Starts a drag on the rect chosen during the last hover in picImage_MouseMove.
		/// m_bOnBorder, also set during hover, decides between a move and a resize of a given edge
		/// or corner. The view rect is stored in m_BackupRect for undo on mouse up. With
		/// m_IsMaiuscPressed set and a fields group selected, the same operation starts on every
		/// child of the group and all their rects are backed up.
		/// </summary>
		public void picImage_MouseDown( object sender, System.Windows.Forms.MouseEventArgs e )
		{
			m_bContextMenuVisible = false;
			if ( m_bLoadingProject ) return;
			if ( m_SelectedScreen == null || m_SelectedScreen.SelectedRect == null ) return;

			m_IsDraggingRect = true;
			m_MovingRect = m_SelectedScreen.SelectedRect;
			m_BackupRect = m_SelectedScreen.SelectedRect.ViewRect;

			TargetDisplayFieldsGroup curGroup = m_SelectedScreen.SelectedFieldsGroup;
			if ( m_IsMaiuscPressed == false || curGroup == null )
			{
				m_SelectedScreen.SelectedRect.MouseOffset = e.Location;
				// Corners are tested before single edges, because a corner sets both axes of
				// m_bOnBorder and would otherwise match a single-edge case first.
				if ( m_bOnBorder.Horizontal == BorderHor.None && m_bOnBorder.Vertical == BorderVer.None )
				{
					m_SelectedScreen.SelectedRect.BeginRectOperationFromView ( RectOperationsFromView.Move );
				}
				else if ( m_bOnBorder.Horizontal == BorderHor.Left && m_bOnBorder.Vertical == BorderVer.Top )
				{
					m_SelectedScreen.SelectedRect.BeginRectOperationFromView ( RectOperationsFromView.SizeLeftTop );
				}
				else if ( m_bOnBorder.Horizontal == BorderHor.Left && m_bOnBorder.Vertical == BorderVer.Bottom )
				{
					m_SelectedScreen.SelectedRect.BeginRectOperationFromView ( RectOperationsFromView.SizeLeftBottom );
				}
				else if ( m_bOnBorder.Horizontal == BorderHor.Right && m_bOnBorder.Vertical == BorderVer.Top )
				{
					m_SelectedScreen.SelectedRect.BeginRectOperationFromView ( RectOperationsFromView.SizeRightTop );
				}
				else if ( m_bOnBorder.Horizontal == BorderHor.Right && m_bOnBorder.Vertical == BorderVer.Bottom )
				{
					m_SelectedScreen.SelectedRect.BeginRectOperationFromView ( RectOperationsFromView.SizeRightBottom );
				}
				else if ( m_bOnBorder.Horizontal == BorderHor.Left )
				{
					m_SelectedScreen.SelectedRect.BeginRectOperationFromView ( RectOperationsFromView.SizeLeft );
				}
				else if ( m_bOnBorder.Horizontal == BorderHor.Right )
				{
					m_SelectedScreen.SelectedRect.BeginRectOperationFromView ( RectOperationsFromView.SizeRight );
				}
				else if ( m_bOnBorder.Vertical == BorderVer.Top )
				{
					m_SelectedScreen.SelectedRect.BeginRectOperationFromView ( RectOperationsFromView.SizeTop );
				}
				else if ( m_bOnBorder.Vertical == BorderVer.Bottom )
				{
					m_SelectedScreen.SelectedRect.BeginRectOperationFromView ( RectOperationsFromView.SizeBottom );
				}
				m_SelectedScreen.DrawDisplayWithout ( m_SelectedScreen.SelectedRect );
			}
			else if ( curGroup != null )
			{
				m_IsStartedGroupMoving = true;
				m_BackupGroupRects = curGroup.GetViewRects ();
				foreach ( DisplayRect rect in curGroup.ChildrenAsRects )
				{
					rect.MouseOffset = e.Location;
					if ( m_bOnBorder.Horizontal == BorderHor.None && m_bOnBorder.Vertical == BorderVer.None )
					{
						rect.BeginRectOperationFromView ( RectOperationsFromView.Move );
					}
					else if ( m_bOnBorder.Horizontal == BorderHor.Left && m_bOnBorder.Vertical == BorderVer.Top )
					{
						rect.BeginRectOperationFromView ( RectOperationsFromView.SizeLeftTop );
					}
					else if ( m_bOnBorder.Horizontal == BorderHor.Left && m_bOnBorder.Vertical == BorderVer.Bottom )
					{
						rect.BeginRectOperationFromView ( RectOperationsFromView.SizeLeftBottom );
					}
					else if ( m_bOnBorder.Horizontal == BorderHor.Right && m_bOnBorder.Vertical == BorderVer.Top )
					{
						rect.BeginRectOperationFromView ( RectOperationsFromView.SizeRightTop );
					}
					else if ( m_bOnBorder.Horizontal == BorderHor.Right && m_bOnBorder.Vertical == BorderVer.Bottom )
					{
						rect.BeginRectOperationFromView ( RectOperationsFromView.SizeRightBottom );
					}
					else if ( m_bOnBorder.Horizontal == BorderHor.Left )
					{
						rect.BeginRectOperationFromView ( RectOperationsFromView.SizeLeft );
					}
					else if ( m_bOnBorder.Horizontal == BorderHor.Right )
					{
						rect.BeginRectOperationFromView ( RectOperationsFromView.SizeRight );
					}
					else if ( m_bOnBorder.Vertical == BorderVer.Top )
					{
						rect.BeginRectOperationFromView ( RectOperationsFromView.SizeTop );
					}
					else if ( m_bOnBorder.Vertical == BorderVer.Bottom )
					{
						rect.BeginRectOperationFromView ( RectOperationsFromView.SizeBottom );
					}
				}
				m_SelectedScreen.DrawDisplayWithout ( curGroup.ChildrenAsRects );
			}

			m_SelectedScreen.DrawDisplay ();

			// Restarts a 150 ms dispatcher timer that sets m_CanRefreshCoordinatesWhileMoving.
			// MouseMove clears the flag after each grid refresh, which limits how often grid
			// coordinates are refreshed during a drag.
			if ( m_TimerRefreshWhileMoving != null ) m_TimerRefreshWhileMoving.Stop();
			m_TimerRefreshWhileMoving = LordaLia.Wpf.Controls.Utilities.StartDispatcherTimer ( 150, ( snd, evt ) => m_CanRefreshCoordinatesWhileMoving = true );
		}


		/// <summary>
		/// Ends a drag. It stops the refresh timer and forces a final grid refresh, then records
		/// undo only if the selected rect's view rect differs from m_BackupRect and a drag was in
		/// progress. A single rect is backed up with its old rect; a group drag backs up the rects
		/// saved for all children at mouse down.
		/// </summary>
		public void picImage_MouseUp( object sender, System.Windows.Forms.MouseEventArgs e )
		{
			if ( m_bLoadingProject || m_SelectedScreen == null ) return;

			if ( m_TimerRefreshWhileMoving != null ) m_TimerRefreshWhileMoving.Stop();
			m_TimerRefreshWhileMoving = null;
			// Left true so the first move of the next drag refreshes the grid at once.
			m_CanRefreshCoordinatesWhileMoving = true;

			if ( m_SelectedScreen != null && m_SelectedScreen.SelectedRect != null )
			{
				m_SelectedScreen.RefreshSelectedRectGridItems ( true, false );
			}
			if ( m_SelectedScreen.SelectedRect != null && m_SelectedScreen.SelectedRect.ViewRect != m_BackupRect && m_MovingRect != null )
			{
				if ( m_IsStartedGroupMoving == false )
				{
					UndoRedoBackupAction( m_SelectedScreen.SelectedParameterFromRect, m_BackupRect );
					SomeDocumentValueChanged( m_SelectedScreen.SelectedParameterFromRect );
				}
				else
				{
					TargetDisplayFieldsGroup curGroup = m_SelectedScreen.SelectedFieldsGroup;
					if ( curGroup != null && m_BackupGroupRects != null )
					{
						UndoRedoBackupAction( curGroup, m_BackupGroupRects );
					}
					// For a group the change is reported through its first child.
					SomeDocumentValueChanged ( curGroup.Children[0] );
				}
			}

			// Only with the TFT43P resolution setting are widths checked for word alignment after
			// each mouse up.
			if ( TFTDisplayEditor_7_inches.Properties.Settings.Default.Resolution == "TFT43P" ) m_SelectedScreen.CheckWidthsAreWordAligned ();
			if ( m_SelectedScreen.SelectedRect != null )
			{
				// Overlaps is called before the operation ends, in the same order as the keyboard
				// move path.
				m_SelectedScreen.SelectedRect.Overlaps ();
				m_SelectedScreen.SelectedRect.EndRectOperationFromView ();
			}

			m_IsStartedGroupMoving = false;
			m_IsDraggingRect = false;
			m_MovingRect = null;
			if ( btnStartAnimation.IsEnabled ) m_SelectedScreen.DrawDisplay ();
			else m_SelectedScreen.DrawDisplayWithout ( m_SelectedScreen.AnimatingRect );

			picImage.Invalidate();
		}

		private void picImage_MouseEnter( object sender, EventArgs e )
		{
		}

		/// <summary>
		/// Clears the hover selection when the pointer leaves, except while m_bContextMenuVisible
		/// is set; MouseDown clears that flag.
		/// </summary>
		private void picImage_MouseLeave( object sender, EventArgs e )
		{
			if ( m_bLoadingProject ) return;
			if ( !m_bContextMenuVisible )
			{
				m_SelectedScreen.SelectedRect = null;
				picImage.Invalidate ();
			}
		}

		/// <summary>
		/// Clearing the dragging flag lets the next MouseMove with no button pressed hit-test again
		/// instead of staying in drag mode.
		/// </summary>
		public void IsOpeningDialogNotify()
		{
			m_IsDraggingRect = false;
		}

		/// <summary>
		/// Works in two modes. With the left button held during a drag, it moves or resizes the
		/// selected rect, or the group, according to m_bOnBorder. With no button and no drag, it
		/// hit-tests to choose the rect and border for the next MouseDown.
		/// </summary>
		public void picImage_MouseMove( object sender, System.Windows.Forms.MouseEventArgs e )
		{
			if ( m_bLoadingProject ) return;
			if ( m_bContextMenuVisible ) return;

			int tx = e.X;
			int ty = e.Y;
			System.Drawing.Point newMousePos = e.Location;

			// Mouse positions are in picture box coordinates; with rulers shown they are shifted
			// by the ruler size into view coordinates. Resizing and hit-testing use the shifted
			// point, while moves pass the raw e.Location.
			if ( Initialization.EnableMillimiteredRulers )
			{
				tx -= Global.RulerSize;
				ty -= Global.RulerSize;
				newMousePos.X -= Global.RulerSize;
				newMousePos.Y -= Global.RulerSize;
			}

			if ( e.Button == System.Windows.Forms.MouseButtons.Left && m_SelectedScreen != null && m_SelectedScreen.SelectedRect != null &&
				  ! (m_SelectedScreen.SelectedRect is TFTDisplayEditor_7_inches.DisplayRects.Image.BackgroundImageDisplayRect) &&
			     m_IsDraggingRect == true )
			{
				// Read once for a group drag, whether it moves or resizes (the grid refresh below).
				TargetDisplayFieldsGroup curGroup = m_SelectedScreen.SelectedFieldsGroup;
				m_SelectedScreen.BackupSelectedRectGridItemsValues();
				if ( m_bOnBorder.Horizontal == BorderHor.None && m_bOnBorder.Vertical == BorderVer.None )
				{
					if ( m_IsStartedGroupMoving == false )
						m_SelectedScreen.SelectedRect.MoveFromView( e.Location );
					else
					{
						if ( curGroup != null )
						{
							// A group moves only if every visible child accepts the new position
							// in PreviewMoveFromView, so one refusal stops the whole group and the
							// children keep their relative layout. Hidden children are neither
							// checked nor moved.
							bool canMove = true;
							foreach ( DisplayRect rect in curGroup.ChildrenAsRects )
							{
								if ( !(rect.WrappingDisplayParameter as TargetDisplayParameter).IsHidden )
								{
									if ( !rect.PreviewMoveFromView ( e.Location ) ) { canMove = false; break; }
								}
							}

							if ( canMove )
							{
								foreach ( DisplayRect rect in curGroup.ChildrenAsRects )
								{
									if ( !(rect.WrappingDisplayParameter as TargetDisplayParameter).IsHidden )
									{
										rect.MoveFromView ( e.Location );
									}
								}
								m_SelectedScreen.RefreshDisplay ( curGroup.ChildrenAsRects );
							}
						}
						else
						{
							m_SelectedScreen.SelectedRect.MoveFromView ( e.Location );
						}
					}
				}
				else if ( m_bOnBorder.Horizontal == BorderHor.Left && m_bOnBorder.Vertical == BorderVer.Top )
				{
					m_SelectedScreen.SelectedRect.SizeTopLeftFromView ( newMousePos );
				}
				else if ( m_bOnBorder.Horizontal == BorderHor.Left && m_bOnBorder.Vertical == BorderVer.Bottom )
				{
					m_SelectedScreen.SelectedRect.SizeBottomLeftFromView ( newMousePos );
				}
				else if ( m_bOnBorder.Horizontal == BorderHor.Right && m_bOnBorder.Vertical == BorderVer.Top )
				{
					m_SelectedScreen.SelectedRect.SizeTopRightFromView ( newMousePos );
				}
				else if ( m_bOnBorder.Horizontal == BorderHor.Right && m_bOnBorder.Vertical == BorderVer.Bottom )
				{
					m_SelectedScreen.SelectedRect.SizeBottomRightFromView ( newMousePos );
				}
				else if ( m_bOnBorder.Horizontal == BorderHor.Left )
				{
					m_SelectedScreen.SelectedRect.SizeLeftFromView ( newMousePos );
				}
				else if ( m_bOnBorder.Horizontal == BorderHor.Right )
				{
					m_SelectedScreen.SelectedRect.SizeRightFromView ( newMousePos );
				}
				else if ( m_bOnBorder.Vertical == BorderVer.Top )
				{
					m_SelectedScreen.SelectedRect.SizeTopFromView ( newMousePos );
				}
				else if ( m_bOnBorder.Vertical == BorderVer.Bottom )
				{
					m_SelectedScreen.SelectedRect.SizeBottomFromView ( newMousePos );
				}
				
				// A single rect is redrawn on every move, while its grid coordinates wait for the
				// refresh flag; a group is redrawn in the move branch above, and only its grid
				// items wait for the flag.
				if ( !m_IsStartedGroupMoving )
				{
					m_SelectedScreen.RefreshDisplay ( m_SelectedScreen.SelectedRect );
					if ( m_CanRefreshCoordinatesWhileMoving )
					{
						m_SelectedScreen.RefreshSelectedRectGridItems ( true, false );
						m_CanRefreshCoordinatesWhileMoving = false;
					}
				}
				else if ( m_CanRefreshCoordinatesWhileMoving )
				{
					foreach ( DisplayRect rect in curGroup.ChildrenAsRects )
					{
						m_SelectedScreen.RefreshSelectedRectGridItems ( rect );
					}
					m_CanRefreshCoordinatesWhileMoving = false;
				}
			}
			else if ( e.Button == System.Windows.Forms.MouseButtons.None && m_IsDraggingRect == false )
			{
				// The selection is rebuilt on every hover move: first cleared, then set to the
				// last used rect in DisplayRects that contains the point.
				m_SelectedScreen.SelectedRect = null;
				m_bOnBorder.Horizontal = BorderHor.None;
				m_bOnBorder.Vertical = BorderVer.None;
				Rectangle viewSelectedRectViewRect = Rectangle.Empty;
				bool unlocked = true;
				foreach ( DisplayRect rect in Enumerable.Reverse ( m_SelectedScreen.DisplayRects ) )
				{
					if ( rect.Used && rect.ContainsPoint(newMousePos ) )
					{
						m_SelectedScreen.SelectedRect = rect;
						viewSelectedRectViewRect = rect.ViewRect;
						// A rect with LockedSize is still selected, but unlocked becomes false, so
						// no border is detected and a drag can only move it.
						if ( !rect.LockedSize ) break;

						unlocked = false;
						break;
					}
				}

				// A border counts when the pointer is less than 4 pixels from an edge, so tx 102
				// with Left 100 sets Left. Left is tested before Right and Top before Bottom, so
				// on a rect narrower than 8 pixels the left edge wins.
				if ( unlocked )
				{
					if ( Math.Abs ( tx - viewSelectedRectViewRect.Left ) < 4 ) m_bOnBorder.Horizontal = BorderHor.Left;
					else if ( Math.Abs ( tx - viewSelectedRectViewRect.Right ) < 4 ) m_bOnBorder.Horizontal = BorderHor.Right;
					if ( Math.Abs ( ty - viewSelectedRectViewRect.Top ) < 4 ) m_bOnBorder.Vertical = BorderVer.Top;
					else if ( Math.Abs ( ty - viewSelectedRectViewRect.Bottom ) < 4 ) m_bOnBorder.Vertical = BorderVer.Bottom;
				}
			}

			picImage.Invalidate();
		}
		#endregion
	}
}
