/*
 * Edits the rows of one display screen's parameter grid: it hides and restores lift-state rects,
 * deletes custom rects, renames rects, reorders rows, clears image or media values and resets
 * values to panel defaults. The methods share m_TargetDisplayParameters (the grid rows),
 * m_DisplayRects, the per-kind custom rect lists and m_HiddenLiftStates. Each change ends with a
 * redraw through DrawDisplay or the main window's RedrawSelectedScreen, and most changes are
 * recorded through UndoRedoBackupAction. Writing "{REFRESH}" into a row's Value or Description
 * makes its displayed text update. After a reorder, row positions are copied into each rect's
 * IndexOfWrappingDisplayParamenter, and RepositionFieldsAutomatically later reads them back to
 * rebuild the order.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.ComponentModel;
using System.Reflection;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Controls.Primitives;

using LordaLia.Drawing.DisplayRects;
using TFTDisplayEditor_7_inches.DisplayRects;
using TFTDisplayEditor_7_inches.DisplayRects.Image;
using TFTDisplayEditor_7_inches.DisplayRects.Text;

using DrawingRectangle = System.Drawing.Rectangle;
using DrawingBitmap = System.Drawing.Bitmap;
using DrawingColor = System.Drawing.Color;
using System.Collections;
using System.Drawing;

namespace TFTDisplayEditor_7_inches
{
	public partial class ParametersGroup : UserControl
	{


		#region PUBLIC PROPERTIES AND METHODS

		/// <summary>
		/// Hides a parameter from the current display
		/// </summary>
		/// <param name="par"></param>
		public void HideParameter(TargetDisplayParameter par)
		{
			// The current value is saved so that ShowParameter can parse BackuppedValue as a bool
			// to restore the Used flag, so the backup must hold "True" or "False" text.
			par.BaseParameter.BackupValue();
			par.RelatedDisplayRect.Used = false;
			par.IsHidden = true;
			par.SynchIsShown(false);
			DrawDisplay();
			// The restore menu is bound to the hidden list only the first time; the reference
			// check avoids resetting ItemsSource on every hide.
			if (Global.AppMainWindow.mnuRestoreHiddenStates.ItemsSource != m_HiddenLiftStates)
			{
				Global.AppMainWindow.mnuRestoreHiddenStates.ItemsSource = m_HiddenLiftStates;
			}
			// The parameter is added after the redraw; because the menu is bound to this list, the
			// parameter appears in it as a restorable entry.
			m_HiddenLiftStates.Add(par);
		}
		/// <summary>
		/// Shows a parameter to the current display
		/// </summary>
		/// <param name="par"></param>
		/// <param name="forceIsUsed"></param>
		public void ShowParameter(TargetDisplayParameter par, bool forceIsUsed)
		{
			// The flag stays true only while the "{REFRESH}" write runs and is cleared right after
			// it, so only that value change sees a restoring state.
			Global.AppMainWindow.IsRestoringAction = true;
			// The || short-circuits, so BackuppedValue is parsed only when forceIsUsed is false;
			// with forceIsUsed true the rect is shown as used whatever the backup holds.
			par.RelatedDisplayRect.Used = forceIsUsed || bool.Parse(par.BaseParameter.BackuppedValue);
			par.BaseParameter.Value = "{REFRESH}";
			Global.AppMainWindow.IsRestoringAction = false;
			par.IsHidden = false;
			par.SynchIsShown(true);
			// Removing the parameter from the bound list drops it from the restore menu.
			m_HiddenLiftStates.Remove(par);
			DrawDisplay();
		}
		#endregion



		#region PRIVATE METHODS
		/// <summary>
		/// Expects a TargetDisplayParameter to be selected in the grid. Custom rects are deleted
		/// outright and only LiftState rects are hidden; any other rect stays, although the
		/// callbacks below still run for it.
		/// </summary>
		public void RemoveSelectedRect()
		{
			TargetDisplayParameter par = gridProperties.SelectedItem as TargetDisplayParameter;
			if(par.IsCustom)
			{
				RemoveCustomRect(par);
				Global.AppMainWindow.UndoRedoBackupAction(par, "{REMOVED}");
			}
			else
			{
				if (par.RelatedDisplayRect is LiftState)
				{
					HideParameter(par);
					Global.AppMainWindow.UndoRedoBackupAction(par, "{REMOVED}");
				}
			}
			m_LastClickedRow = null; //so it deletes what we selected later...
			// m_ToolbarButtonsSynchNeeded and m_SomeValueChanged run with the rect marked unused.
			// Its previous used flag is put back afterwards, so a hidden state keeps the flag that
			// HideParameter gave it.
			bool old = par.RelatedDisplayRect.Used;
			par.RelatedDisplayRect.Used = false;
			m_ToolbarButtonsSynchNeeded(par);
			m_SomeValueChanged(par);
			par.RelatedDisplayRect.Used = old;

			
		}

		/// <summary>
		/// Takes the rect out of both shared lists and out of the matching custom list chosen by
		/// ItemName. The selection is cleared and the display redrawn even when par is null.
		/// </summary>
		public void RemoveCustomRect(TargetDisplayParameter par)
		{
			if (par != null)
			{
				m_DisplayRects.Remove(par.RelatedDisplayRect);
				m_TargetDisplayParameters.Remove(par);
				// Item names other than the three Jolly kinds have no custom list, so they are
				// removed only from the two shared collections.
				switch (par.RelatedDisplayRect.ItemName)
				{
					case DisplayItem.JollyAnimation:
					    m_CustomAnimationRects.Remove(par.RelatedDisplayRect as GenericAnimation);
						break;
					case DisplayItem.JollyImage:
					    m_CustomImageRects.Remove(par.RelatedDisplayRect as GenericImage);
						break;
					case DisplayItem.JollyMessage:
					    m_CustomTextRects.Remove(par.RelatedDisplayRect as GenericText);
						break;
				}
			}
			m_SelectedRect = null;
		    DrawDisplay();
		}
		/// <summary>
		/// Reads and writes FriendlyName by reflection, so any rect type with a string FriendlyName
		/// property works. A type without it starts with an empty name, the new name is not stored,
		/// and the description is still refreshed.
		/// </summary>
		public void RenameSelectedRect()
		{
			TargetDisplayParameter selectedParameter = gridProperties.SelectedItem as TargetDisplayParameter;
			if (selectedParameter != null)
			{
				string oldName = "";
				Type t = selectedParameter.RelatedDisplayRect.GetType();
				PropertyInfo p = t.GetProperty("FriendlyName");
				if (p != null)
				{
					oldName = (string)p.GetValue(selectedParameter.RelatedDisplayRect, null);
				}
				
				WndDefineRectName w = new WndDefineRectName();
				w.Owner = m_Parent;
				w.WindowStartupLocation = WindowStartupLocation.CenterOwner;
				w.Name = oldName;
				// Only LiftState rects can be renamed on both screens; for them the option is on
				// by default.
				if (selectedParameter.RelatedDisplayRect is LiftState)
				{
					w.chkRenameInAllScreens.IsChecked = true;
					w.chkRenameInAllScreens.IsEnabled = true;
				}
				else
				{
					w.chkRenameInAllScreens.IsChecked = false;
					w.chkRenameInAllScreens.IsEnabled = false;
				}
				var res = w.ShowDialog();
				// ShowDialog returns bool?, and res == true is already false for null.
				if (res == true && res != null)
				{
					if (p != null)
					{
						p.SetValue(selectedParameter.RelatedDisplayRect, w.Name, null);
					}
					selectedParameter.Description = "{REFRESH}"; //this forces the switch in converter logic to refresh the description field and show updated items
					// The matching lift state on the other screen (main or emerg) is found by
					// being a LiftState with the same Index.
					if (selectedParameter.RelatedDisplayRect is LiftState && w.RenameInAllScreens)
					{
						TargetDisplayParameter otherSameParameter = null;
						try
						{
							// ToLower makes the screen-name test case-insensitive; any other
							// screen name leaves otherSameParameter null.
							if (ScreenName.ToLower() == "main")
							{
								otherSameParameter = m_Parent.groupEmergencyScreen.TargetDisplayParameters.First<TargetDisplayParameter>((candidate) => { return (candidate.RelatedDisplayRect is LiftState && candidate.Index == selectedParameter.Index); });
							}
							else if (ScreenName.ToLower() == "emerg")
							{
								otherSameParameter = m_Parent.groupMainScreen.TargetDisplayParameters.First<TargetDisplayParameter>((candidate) => { return (candidate.RelatedDisplayRect is LiftState && candidate.Index == selectedParameter.Index); });
							}
						}
						catch
						{
							// First throws when no row matches, and the catch turns that case into
							// "rename nothing else".
							otherSameParameter = null;
						}
						if (otherSameParameter != null)
						{
							((otherSameParameter.RelatedDisplayRect) as LiftState).FriendlyName = w.Name;
							otherSameParameter.Description = "{REFRESH}";
						}
					}
				}
			}
		}
		/// <summary>
		/// Writes each row's list position into its rect. Rows without a rect are skipped but still
		/// count, so rows [group, A, B] give A the value 1 and B the value 2.
		/// </summary>
		public void UpdatePositionIndexesFromActualPosition()
		{
			for (int i = 0; i < m_TargetDisplayParameters.Count; i++)
			{
				if (m_TargetDisplayParameters[i].RelatedDisplayRect != null)
				{
					m_TargetDisplayParameters[i].RelatedDisplayRect.IndexOfWrappingDisplayParamenter = i;
				}
			}
		}
		/// <summary>
		/// Rebuilds row order from the stored indexes and returns false when the first lift state
		/// has none (a negative value). First throws if the screen has no LiftState rows.
		/// </summary>
		public bool RepositionFieldsAutomatically()
		{
			// Where is lazy, so liftStates is evaluated again each time it is enumerated below.
			IEnumerable<TargetDisplayParameter> liftStates = m_TargetDisplayParameters.Where<TargetDisplayParameter>((p) => { return p.RelatedDisplayRect is LiftState; });
			if (liftStates.First<TargetDisplayParameter>().RelatedDisplayRect.IndexOfWrappingDisplayParamenter < 0)
				return false; //the object holds no information about start index... this happens when invalid or incomplete/old rect files are imported without user setting the index properly
			// Groups are placed one row above the lowest lift-state index; with states stored at
			// 7, 8 and 9, every group row is moved to 6.
			int minStateParameterStartingIndex = int.MaxValue;
			foreach (TargetDisplayParameter state in liftStates)
			{
				if (state.RelatedDisplayRect != null)
				{
					if (state.RelatedDisplayRect is LiftState)
					{
						if (state.RelatedDisplayRect.IndexOfWrappingDisplayParamenter < minStateParameterStartingIndex)
						{
							minStateParameterStartingIndex = state.RelatedDisplayRect.IndexOfWrappingDisplayParamenter;
						}
					}
				}
			}
			// Looping over a snapshot allows Move to rearrange the live collection during the
			// loop.
			List<TargetDisplayParameter> items = new List<TargetDisplayParameter>(m_TargetDisplayParameters);
			foreach (TargetDisplayParameter par in items)
			{
				// Option rows (those with an options group) keep their places.
				if (par.RelatedOptionsGroup == null)
				{
					// The position is looked up again for each row because earlier moves shift the
					// list.
					int currParIndex = m_TargetDisplayParameters.IndexOf(par);
					if (par is TargetDisplayFieldsGroup)
					{
						m_TargetDisplayParameters.Move(currParIndex, minStateParameterStartingIndex - 1);
					}
					else
					{
						if (par.RelatedDisplayRect != null)
						{
							// Each rect row goes back to its stored position; rows without a rect
							// are not moved.
							m_TargetDisplayParameters.Move(currParIndex, m_TargetDisplayParameters[currParIndex].RelatedDisplayRect.IndexOfWrappingDisplayParamenter);
						}
					}
				}
			}
			return true;
		}
		/// <summary>
		/// Handles three cases: a top-level rect row, a field row inside a group, and a group row
		/// moved together with its children. Any exception, such as ElementAt past either end, is
		/// swallowed and the list is left as far as it got.
		/// </summary>
		public void MoveSelectedField(bool up)
		{
			TargetDisplayParameter selectedParameter = gridProperties.SelectedItem as TargetDisplayParameter;
			if (selectedParameter != null)
			{
				try
				{
					// The row is located through BaseParameter rather than through the grid item
					// itself.
					int userDataRowIndex = m_TargetDisplayParameters.IndexOf(selectedParameter.BaseParameter);
					if (m_TargetDisplayParameters.ElementAt<TargetDisplayParameter>(userDataRowIndex).RelatedOptionsGroup != null)
					{
						//this is an option (combobox items) param, do nothing
						return;
					}
					int firstRectIndex = -1;
					//this is needed so we can't go above this index
					try
					{
						// The first option row marks the lower limit, so a move must land strictly
						// after it. If there is no option row the limit is -1 and any index
						// passes.
						firstRectIndex = m_TargetDisplayParameters.IndexOf(m_TargetDisplayParameters.First<TargetDisplayParameter>(p => p.RelatedOptionsGroup != null));
					}
					catch
					{
						firstRectIndex = -1;
					}
					// For a top-level row, a neighbour that is a group or belongs to one makes the
					// row jump the whole group. Up lands on the group's index; down lands on the
					// group index plus ChildrenAsRects.Count.
					if (!(m_TargetDisplayParameters.ElementAt<TargetDisplayParameter>(userDataRowIndex) is TargetDisplayFieldsGroup) && m_TargetDisplayParameters.ElementAt<TargetDisplayParameter>(userDataRowIndex).ParentFieldGroup == null)
					{
						//this is any of the main rects, names title lift state etc... not one from a state group
						int relativeIndex = up ? userDataRowIndex - 1 : userDataRowIndex + 1;
						// Example: the row at 4 moving down past a group at 5 with children at 6
						// to 8 gives 5+3=8, and Move(4,8) places it after the last child.
						TargetDisplayFieldsGroup bottomParentGroup = m_TargetDisplayParameters.ElementAt<TargetDisplayParameter>(relativeIndex) as TargetDisplayFieldsGroup;
						if (bottomParentGroup == null)
						{
							//there is no group below or above me... it must be another regular parameter
							bottomParentGroup = m_TargetDisplayParameters.ElementAt<TargetDisplayParameter>(relativeIndex).BaseParameter.ParentFieldGroup;
						}
						if (bottomParentGroup != null)
						{
							//selected is going over a parent or under a parent, where the parent is a state or set of states
							relativeIndex = m_TargetDisplayParameters.IndexOf((TargetDisplayParameter)bottomParentGroup) + (up ? 0 : bottomParentGroup.ChildrenAsRects.Count);

						}
						// Besides the option-row limit, this also keeps the target inside the
						// list.
						if (relativeIndex > firstRectIndex && relativeIndex < m_TargetDisplayParameters.Count)
						{
							m_TargetDisplayParameters.Move(userDataRowIndex, relativeIndex );
						}
					}
					else if (!(m_TargetDisplayParameters.ElementAt<TargetDisplayParameter>(userDataRowIndex) is TargetDisplayFieldsGroup) && m_TargetDisplayParameters.ElementAt<TargetDisplayParameter>(userDataRowIndex).ParentFieldGroup != null)
					{
						// we are moving a property (rect value such as "highpos" or "name") from within a state (because im picking from inside it)
						TargetDisplayFieldsGroup underGroup = m_TargetDisplayParameters.ElementAt<TargetDisplayParameter>(userDataRowIndex).ParentFieldGroup;
						// A field row may only move within its own group: the target must be above
						// the group row and at most Children.Count rows below it.
						int relativeStateIndex = m_TargetDisplayParameters.IndexOf((TargetDisplayParameter)underGroup);
						int relativeIndex = up ? userDataRowIndex -1 : userDataRowIndex + 1;
						// Example: with the group at 5 and children at 6 and 7, moving up from 6
						// gives 5 and moving down from 7 gives 8, and both are refused.
						if (relativeIndex > relativeStateIndex && relativeIndex <= relativeStateIndex +  underGroup.Children.Count)
						{
							//we are keeping it within the limits of the state
							m_TargetDisplayParameters.Move(userDataRowIndex, relativeIndex);
						}
					}
					else if (m_TargetDisplayParameters.ElementAt<TargetDisplayParameter>(userDataRowIndex) is TargetDisplayFieldsGroup)
					{
						TargetDisplayFieldsGroup group = m_TargetDisplayParameters.ElementAt<TargetDisplayParameter>(userDataRowIndex) as TargetDisplayFieldsGroup;
						// Up moves by -1; down skips the group's own children plus one row, so a
						// group with 2 children moves by 3.
						int relativeIndex = up ? -1 : 1 + group.Children.Count;
						int newIndex = userDataRowIndex + relativeIndex;
						if (newIndex > firstRectIndex && newIndex < m_TargetDisplayParameters.Count)
						{
								// The group moves first and each child is then shifted by the same
								// offset. With the group at 5, children at 6 and 7 and a row at 8,
								// moving down ends as row, group, child1, child2.
								m_TargetDisplayParameters.Move(userDataRowIndex, newIndex);
								//move the fields of the group so the are together with their own parent
								foreach (TargetDisplayParameter par in group.Children)
								{
										int newChildIndex = m_TargetDisplayParameters.IndexOf(par) + relativeIndex;
										m_TargetDisplayParameters.Move(m_TargetDisplayParameters.IndexOf(par), newChildIndex);
								}

						}
					}
				}
				catch
				{

				}
				// Stored indexes are resynchronised after every attempt, even when nothing moved
				// or an exception was caught.
				for (int i = 0; i < m_TargetDisplayParameters.Count; i++)
				{
					if (m_TargetDisplayParameters[i].RelatedDisplayRect != null)
					{
						m_TargetDisplayParameters[i].RelatedDisplayRect.IndexOfWrappingDisplayParamenter = i;
					}
				}
			}


		}

		/// <summary>
		/// The last clicked row takes priority over the selected parameter. Only Remove, Image and
		/// MediaFile rows are acted on, and read-only rows are ignored.
		/// </summary>
		public void DeleteSelectedValue()
		{
			if (m_SelectedParameter == null && m_LastClickedRow == null)
			{
				return;
			}
			TargetDisplayParameter par = m_LastClickedRow != null ? ((FrameworkElement)m_LastClickedRow).DataContext as TargetDisplayParameter : null;
			if(par == null)
			{
				par = m_SelectedParameter;
			}
			if (par == null || par.IsReadOnly)
			{
				return;
			}
			if (par.PropertyName == TargetDisplayParameter.PropertyNames.Remove)
			{
				// Row deletion is allowed only while the main window's remove button is enabled.
				if (Global.AppMainWindow.btnRemoveRect.IsEnabled)
				{
					RemoveSelectedRect();
				}
				return;
			}
			if(par.PropertyName != TargetDisplayParameter.PropertyNames.Image && par.PropertyName != TargetDisplayParameter.PropertyNames.MediaFile)
			{
				return;
			}
			
			bool hasValidProperty = true;
			string oldImagePath = par.Value;
			if (par.PropertyName == TargetDisplayParameter.PropertyNames.Image)
			{
				if (par.RelatedDisplayRect is LiftDir) //we are dealing with "dirs" we have to kind of fake it since dir animations are handled in 3 properties
				{
					LiftDir dir1 = par.RelatedDisplayRect as LiftDir;
					// The parent row tells which direction animation owns the image, and the
					// ImageIndexOf methods map the per-animation index to the rect's shared image
					// slot.
					switch (par.Parent.PropertyName)
				    {
						case TargetDisplayParameter.PropertyNames.NumFramesUp:
							dir1.set_Image((short)dir1.ImageIndexOfFrameUp(par.Index), "");
							break;
						case TargetDisplayParameter.PropertyNames.NumFramesDown:
							dir1.set_Image((short)dir1.ImageIndexOfFrameDown(par.Index), "");
							break;
						case TargetDisplayParameter.PropertyNames.NumStaticImages:
							dir1.set_Image((short)dir1.ImageIndexOfStaticImage(par.Index), "");
							break;
					}
				}
				else if (par.RelatedDisplayRect.ItemName != DisplayItem.PlayList && par.RelatedDisplayRect.ItemName != DisplayItem.DefinedRect)
				{
					(par.RelatedDisplayRect as ImageDisplayRect).set_Image((short)par.Index, "");
					// Of the image rects cleared here, only a user background also triggers
					// m_BackgroundImagesChanged.
					if (par.RelatedDisplayRect.ItemName == DisplayItem.UserBackground)
					{
						//update the display dropdown only if its a background image...
						m_BackgroundImagesChanged();
					}
				}
				else
				{
					hasValidProperty = false;
				}

			}
			
			else if (par.PropertyName == TargetDisplayParameter.PropertyNames.MediaFile)
			{
				// A MediaFile row on a rect that is not a playlist clears nothing, but the refresh
				// and undo below still run.
				if (par.RelatedDisplayRect is PlayListDisplayRect)
				{
					(par.RelatedDisplayRect as PlayListDisplayRect).SetMediaFile("", par.Index);
				}
			}
			if (hasValidProperty)
			{
				par.Value = "{REFRESH}";
				Global.AppMainWindow.RedrawSelectedScreen();
				// Undo is recorded only when there was a previous path, so clearing an empty slot
				// leaves no undo entry.
				if (oldImagePath != null && oldImagePath != "")
				{
					Global.AppMainWindow.UndoRedoBackupAction(par, oldImagePath);
				}
			}
			
		}
		/// <summary>
		/// Coordinates can be reset even on a read-only row. The old value is captured as a string
		/// and, for Font, FontColor and Coordinates, also as an object so that undo can restore
		/// non-string values.
		/// </summary>
		public void ResetSelectedValue(StandardRotations currentDisplayRotation)
		{
			if(m_SelectedParameter == null && m_LastClickedRow == null)
			{
				return;
			}
			TargetDisplayParameter par = m_LastClickedRow != null ? ((FrameworkElement)m_LastClickedRow).DataContext as TargetDisplayParameter : null;
			if(par == null)
			{
				par = m_SelectedParameter;
			}
			if(par == null || (par.IsReadOnly && par.PropertyName != TargetDisplayParameter.PropertyNames.Coordinates))
			{
				return;
			}
			string oldValue = par.Value;
			// The Font case assumes the rect is a GenericText.
			object customOldValueFromNonPrimitiveTypes = par.PropertyName == TargetDisplayParameter.PropertyNames.Font ? (par.RelatedDisplayRect as GenericText).FontStyle : null;
			if (par.PropertyName == TargetDisplayParameter.PropertyNames.FontColor)
			{
				customOldValueFromNonPrimitiveTypes = (par.RelatedDisplayRect as GenericText).FontColor;
			}
			if (par.PropertyName == TargetDisplayParameter.PropertyNames.Coordinates)
			{
				customOldValueFromNonPrimitiveTypes = par.RelatedDisplayRect.DisplayRect;
			}
			
			// The configured panel type picks the reset routine; a value matching no case resets
			// nothing, but the refresh below still runs.
			switch (Properties.Settings.Default.Resolution)
			{
				case "TFT28P":
					ResetSelectedValue28(par, currentDisplayRotation);
					break;
				case "TFT43P":
					ResetSelectedValue43(par, currentDisplayRotation);
					break;
				case "TFT70P":
					ResetSelectedValue70(par, currentDisplayRotation);
					break;
			}
			Global.AppMainWindow.IsRestoringAction = true;
			par.IsEditingFromDataGrid = false;
			par.Value = "{REFRESH}";
			(System.Windows.Application.Current.MainWindow as MainWindow).RedrawSelectedScreen();
			Global.AppMainWindow.IsRestoringAction = false;
			// Undo is recorded only when Value, read after the refresh, differs from the old
			// string. The object snapshot is used in place of the string when there is one.
			if (oldValue != null && oldValue != par.Value)
			{
				if (customOldValueFromNonPrimitiveTypes != null)
				{
					Global.AppMainWindow.UndoRedoBackupAction(par, customOldValueFromNonPrimitiveTypes);
					return; //this is needed because of fontstyle
				}
				Global.AppMainWindow.UndoRedoBackupAction(par, oldValue);
			}
		}
		/// <summary>
		/// Resets the default values of the display parameter
		/// </summary>
		/// <param name="par">The parameter that is to be reset to its default values</param>
		/// <param name="currentDisplayRotation">The current rotation of the display (might have impact on some of the default values</param>
		public void ResetSelectedValue28(TargetDisplayParameter par, StandardRotations currentDisplayRotation)
		{
			// Index 1 selects the portrait (90 or 270 degree) defaults and index 0 the rest; it
			// indexes every default array used below.
			int orientationIndex = 0;
			if(currentDisplayRotation == StandardRotations._270deg || currentDisplayRotation == StandardRotations._90deg)
			{
				orientationIndex = 1;
			}
			// An option row resets only its own option field from DefaultOptions. The language
			// options are left as they are, and WorkingMode comes from m_Mode when one is set.
			if (par.RelatedOptionsGroup != null)
			{
				DisplayOptions defaultOptions =  par.RelatedOptionsGroup.DefaultOptions[orientationIndex];
				switch (par.PropertyName)
				{
					case TargetDisplayParameter.PropertyNames.TargetLanguage:
                    case TargetDisplayParameter.PropertyNames.TargetLanguage2:
						break;
					case TargetDisplayParameter.PropertyNames.WorkingMode:
						if (m_Mode != null)
						{
							par.RelatedOptionsGroup.WorkingMode = m_Mode.DefaultWorkingMode28[orientationIndex];
						}
						else
						{
							par.RelatedOptionsGroup.WorkingMode = defaultOptions.WorkingMode;
						}
						break;
					case TargetDisplayParameter.PropertyNames.MenuLanguage:
						par.RelatedOptionsGroup.MenuLanguage = defaultOptions.MenuLanguage;
						break;
					case TargetDisplayParameter.PropertyNames.GongType:
						par.RelatedOptionsGroup.Gong.GongType = defaultOptions.Gong.GongType;
						break;
					case TargetDisplayParameter.PropertyNames.GongVolume:
						par.RelatedOptionsGroup.Gong.GongVolume = defaultOptions.Gong.GongVolume;
						break;
					case TargetDisplayParameter.PropertyNames.LightLevel:
						par.RelatedOptionsGroup.DisplayLight.Light_Level = defaultOptions.DisplayLight.Light_Level;
						break;
					case TargetDisplayParameter.PropertyNames.StandByLevel:
						par.RelatedOptionsGroup.StandByLevel = defaultOptions.StandByLevel;
						break;
					case TargetDisplayParameter.PropertyNames.AutoTurnOff:
						par.RelatedOptionsGroup.DisplayLight.AutoTurnOff_Seconds = defaultOptions.DisplayLight.AutoTurnOff_Seconds;
						break;
					case TargetDisplayParameter.PropertyNames.AntiBounceTime:
						par.RelatedOptionsGroup.AntiBounceTime = defaultOptions.AntiBounceTime;
						break;
				}
			}
			else if(par.RelatedDisplayRect != null)
			{
				// The default rect for this orientation is converted to a WPF Int32Rect for the
				// reset helpers.
				DrawingRectangle defaultRect = par.RelatedDisplayRect.get_DefaultRect(orientationIndex);
				Int32Rect defaultRectangle = new Int32Rect(defaultRect.X, defaultRect.Y, defaultRect.Width, defaultRect.Height);
				ImageDisplayRect image = par.RelatedDisplayRect as ImageDisplayRect;
				string defaultImage = "";
				// A default image is looked up only for an Image row with a non-negative index; a
				// failed lookup leaves it empty.
				if (image != null && par.PropertyName == TargetDisplayParameter.PropertyNames.Image && par.Index > -1)
				{
					try
					{
						defaultImage = image.get_DefaultImage(orientationIndex, par.Index);
					}
					catch
					{
						
					}
				}

				// These text defaults apply only to rects that are not text rects; a
				// TextDisplayRect replaces them with its own per-orientation defaults.
				System.Drawing.Font defaultFontStyle = new System.Drawing.Font("Times New Roman", 20);
				System.Drawing.SolidBrush defaultFontColor = new System.Drawing.SolidBrush(DrawingColor.Red);
				TextDisplayRect.TextAlignments defaultTextAlignment = TextDisplayRect.TextAlignments.Left;
				bool defaultUseGradient = false;
				bool defaultUseShadow = false;
				TextDisplayRect.ScrollingTypes scrollType = TextDisplayRect.ScrollingTypes.None;
				string defaultCustomTextValue = "";
				TextDisplayRect textDisplayRect = par.RelatedDisplayRect as TextDisplayRect;
				if (textDisplayRect != null)
				{
					defaultFontStyle = textDisplayRect.get_DefaultFontStyle(orientationIndex);
					defaultFontColor = textDisplayRect.get_DefaultFontColor(orientationIndex);
					defaultTextAlignment = textDisplayRect.get_DefaultTextAlignment(orientationIndex);
					defaultUseGradient = textDisplayRect.get_DefaultUseGradient(orientationIndex);
					defaultUseShadow = textDisplayRect.get_DefaultUseShadow(orientationIndex);
					scrollType = textDisplayRect.get_DefaultScrolling(orientationIndex);
				}
				switch (par.RelatedDisplayRect.ItemName)
				{
					case DisplayItem.Title:
					case DisplayItem.Labels:
						_ResetTextRectValue(par, defaultRectangle, 0, defaultCustomTextValue, defaultFontStyle, defaultFontColor, defaultUseGradient, defaultUseShadow, scrollType, defaultTextAlignment, orientationIndex);
						break;
					case DisplayItem.UserBackground:
						(image as BackgroundDisplayRect).setColor((image as BackgroundDisplayRect).DefaultColor[orientationIndex]);
						break;
					case DisplayItem.LiftDir:
						// Image rows default to the up-animation slot; a down or static parent
						// switches the mapping. Rows other than Image keep index -1 and so get an
						// empty default image.
						int imageIndex = 0;
						int defaultImageIndexValue = -1;
						if (par.PropertyName == TargetDisplayParameter.PropertyNames.Image)
						{
							imageIndex = (par.RelatedDisplayRect as LiftDir).ImageIndexOfFrameUp(par.Index);
							defaultImageIndexValue = (par.RelatedDisplayRect as LiftDir).DefaultImageIndexOfFrameUp(orientationIndex, par.Index);
							if (par.Parent != null && par.Parent.PropertyName == TargetDisplayParameter.PropertyNames.NumFramesDown)
							{
								//this animation has its images mixed with the other animations at rumtime (index wise, same as the DDD)
								imageIndex = (par.RelatedDisplayRect as LiftDir).ImageIndexOfFrameDown(par.Index);
								defaultImageIndexValue = (par.RelatedDisplayRect as LiftDir).DefaultImageIndexOfFrameDown(orientationIndex, par.Index);
							}
							else if (par.Parent != null && par.Parent.PropertyName == TargetDisplayParameter.PropertyNames.NumStaticImages)
							{
								//this animation has its images mixed with the other animations at rumtime (index wise, same as the DDD)
								imageIndex = (par.RelatedDisplayRect as LiftDir).ImageIndexOfStaticImage(par.Index);
								defaultImageIndexValue = (par.RelatedDisplayRect as LiftDir).DefaultImageIndexOfStaticImage(orientationIndex, par.Index);
							}
						}
						
						//the default images for the Dir rects are always based on "frame 1.png" positions (the LiftDir RelatedimageIndex)
						if (image != null && defaultImageIndexValue > -1)
						{
							try
							{
								defaultImage = image.get_DefaultImage(orientationIndex, defaultImageIndexValue);
							}
							catch
							{
								//the default images may not be set yet, so fall back to the startup image path
								defaultImage = string.Format("{0}{1}", Global.StartupDirImgPath, Global.DEFAULT_LIFT_DIR_FRAMES[(int)defaultImageIndexValue]);
							}
						}
						else
						{
							defaultImage = "";
						}
						_ResetImageRectValue(par, defaultRectangle, imageIndex, defaultImage, orientationIndex);
						break;
					case DisplayItem.LiftState:
						// A lift state's SelectedImage chooses the default image. When it is
						// outside Images, defaultImage keeps whatever was found earlier for this
						// row.
						int defaultStateImageIndex = (par.RelatedDisplayRect as LiftState).SelectedImage;
						if (defaultStateImageIndex > -1 && defaultStateImageIndex < (par.RelatedDisplayRect as LiftState).Images.Length)
						{
							if(image != null &&  defaultStateImageIndex > -1)
							{
								try
								{
									defaultImage = image.get_DefaultImage(orientationIndex, defaultStateImageIndex);
								}
								catch
								{
									//the default images may not be set yet, so fall back to the startup image path
									defaultImage = string.Format("{0}{1}", Global.StartupStateImgPath, Global.DEFAULT_LIFT_STATE_FIRST_FRAMES[(int)defaultStateImageIndex]);
								}
							}
							else
							{
								// With no image rect the startup state-image path is used
								// directly.
								defaultImage = string.Format("{0}{1}", Global.StartupStateImgPath, Global.DEFAULT_LIFT_STATE_FIRST_FRAMES[(int)defaultStateImageIndex]);
							}
						}
						// Unlike LiftDir, the lift state resets the slot given by the row's own
						// Index.
						_ResetImageRectValue(par, defaultRectangle, par.Index, defaultImage, orientationIndex);
						break;
					case DisplayItem.CustomerLogo:
						// The customer logo always resets image slot 0.
						_ResetImageRectValue(par, defaultRectangle, 0, defaultImage, orientationIndex);
						break;
					case DisplayItem.User:
						_ResetTextRectValue(par, defaultRectangle, 0, defaultCustomTextValue, defaultFontStyle, defaultFontColor, defaultUseGradient, defaultUseShadow, scrollType, defaultTextAlignment, orientationIndex);
						break;
					// Item kinds not listed here are left unchanged.
					default:
						break;
				}
			}
		}
		#endregion

	}
}
