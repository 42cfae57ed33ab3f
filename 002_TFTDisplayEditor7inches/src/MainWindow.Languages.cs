/*
 * Keeps the main window's language-dependent parts in step with the current settings. Menu toggles
 * call ShowVoicerLanguage, which inserts or removes a pair of header columns per voice language in
 * the floor table and service message grids and shifts the later headers. UpdateStrings reloads
 * every caption through Global.Strings, then calls UpdateServMsgCaptions and
 * UpdateSynthLanguageColumns and redraws the selected screen. Smaller helpers check removable
 * drives, toggle rulers, track the Ctrl and Shift keys in m_IsCtrlPressed and m_IsMaiuscPressed,
 * and reload the default project when the TFT28P resolution is picked.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.IO.Compression;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Forms;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Media;

using TFTDisplayEditor_7_inches.DisplayRects;
using LordaLia.Wpf.Controls;

namespace TFTDisplayEditor_7_inches
{
	/// <summary>
	/// Logica di interazione per MainWindow.xaml
	/// </summary>
	public partial class MainWindow : Window
	{
		/// <summary>
		/// Each voice language owns two adjacent header columns in both header grids: a star-sized
		/// text column with MinWidth 80 and a fixed 3-pixel splitter column. Showing a language
		/// inserts that pair and moves every later language's header two columns right. Hiding
		/// removes the pair and moves them back. The layout stays consistent only if calls for a
		/// language alternate between show and hide, because nothing here checks whether the pair
		/// is already present.
		/// </summary>
		private void ShowVoicerLanguage(TargetLanguages lang, bool show)
		{
			Visibility visibility = show == true ? Visibility.Visible : Visibility.Collapsed;

			// Both target indices are computed before any ColumnDefinition is inserted or removed,
			// so they are based on the grids as they were before this call.
			int floorTableLangIndex = _CalcFloorTableLangColumnIndex(lang);
			int servMsgLangIndex = _CalcServiceMessagesLangColumnIndex(lang);

			// langIndex is the language's fixed position, 0 to 7, used by the header lookup
			// helpers and by the shift loops, which treat every higher position as lying further
			// right. An enum value not listed here leaves it at 0.
			int langIndex = 0;
			switch (lang)
			{
				// The data grids are only shown or collapsed. Only the header grids get
				// ColumnDefinitions added or removed.
				case TargetLanguages.En: langIndex = 0; gridFloorSynthWav0.Visibility = visibility; gridServiceSynthWav0.Visibility = visibility; break;
				case TargetLanguages.It: langIndex = 1; gridFloorSynthWav1.Visibility = visibility; gridServiceSynthWav1.Visibility = visibility; break;
				case TargetLanguages.Fr: langIndex = 2; gridFloorSynthWav2.Visibility = visibility; gridServiceSynthWav2.Visibility = visibility; break;
				case TargetLanguages.De: langIndex = 3; gridFloorSynthWav3.Visibility = visibility; gridServiceSynthWav3.Visibility = visibility; break;
				case TargetLanguages.Ru: langIndex = 4; gridFloorSynthWav4.Visibility = visibility; gridServiceSynthWav4.Visibility = visibility; break;
				case TargetLanguages.Es: langIndex = 5; gridFloorSynthWav5.Visibility = visibility; gridServiceSynthWav5.Visibility = visibility; break;
				case TargetLanguages.Pt: langIndex = 6; gridFloorSynthWav6.Visibility = visibility; gridServiceSynthWav6.Visibility = visibility; break;
				case TargetLanguages.Cz: langIndex = 7; gridFloorSynthWav7.Visibility = visibility; gridServiceSynthWav7.Visibility = visibility; break;
			}

			if (show == true)
			{
				// For example, with floorTableLangIndex 4 the text column goes in at 4 and the
				// splitter at 5, and whatever was at column 4 moves to 6.
				gridFloorTableColumnHeaders.ColumnDefinitions.Insert(floorTableLangIndex, new ColumnDefinition() { Width = new GridLength(1, GridUnitType.Star), MinWidth = 80 });
				gridFloorTableColumnHeaders.ColumnDefinitions.Insert(floorTableLangIndex + 1, new ColumnDefinition() { Width = new GridLength(3) });

				_FloorTableHeaderTextFromIndex(langIndex).Visibility = Visibility.Visible;
				_FloorTableHeaderSplitterFromIndex(langIndex).Visibility = Visibility.Visible;
				// The header's column is set explicitly here, so any value it drifted to while
				// hidden is overwritten.
				_FloorTableHeaderTextFromIndex(langIndex).SetValue(Grid.ColumnProperty, floorTableLangIndex);
				_FloorTableHeaderSplitterFromIndex(langIndex).SetValue(Grid.ColumnProperty, floorTableLangIndex + 1);

				gridServiceMessagesColumnHeaders.ColumnDefinitions.Insert(servMsgLangIndex, new ColumnDefinition() { Width = new GridLength(1, GridUnitType.Star), MinWidth = 80 });
				gridServiceMessagesColumnHeaders.ColumnDefinitions.Insert(servMsgLangIndex + 1, new ColumnDefinition() { Width = new GridLength(3) });

				_ServiceMessagesHeaderTextFromIndex(langIndex).Visibility = Visibility.Visible;
				_ServiceMessagesHeaderSplitterFromIndex(langIndex).Visibility = Visibility.Visible;

				_ServiceMessagesHeaderTextFromIndex(langIndex).SetValue(Grid.ColumnProperty, servMsgLangIndex);
				_ServiceMessagesHeaderSplitterFromIndex(langIndex).SetValue(Grid.ColumnProperty, servMsgLangIndex + 1);

				// Headers of all later languages, collapsed ones included, move right by 2. For
				// example, showing It (position 1) shifts positions 2 to 7.
				for (int i = langIndex + 1; i < 8; i++)
				{
					_FloorTableHeaderTextFromIndex(i).SetValue(Grid.ColumnProperty, (int)_FloorTableHeaderTextFromIndex(i).GetValue(Grid.ColumnProperty) + 2);
					_FloorTableHeaderSplitterFromIndex(i).SetValue(Grid.ColumnProperty, (int)_FloorTableHeaderSplitterFromIndex(i).GetValue(Grid.ColumnProperty) + 2);

					_ServiceMessagesHeaderTextFromIndex(i).SetValue(Grid.ColumnProperty, (int)_ServiceMessagesHeaderTextFromIndex(i).GetValue(Grid.ColumnProperty) + 2);
					_ServiceMessagesHeaderSplitterFromIndex(i).SetValue(Grid.ColumnProperty, (int)_ServiceMessagesHeaderSplitterFromIndex(i).GetValue(Grid.ColumnProperty) + 2);
				}

				//SET COLUMN VALUE FOR 'first voice access' textblock
				spFirstFloor.SetValue(Grid.ColumnProperty, (int)spFirstFloor.GetValue(Grid.ColumnProperty) + 2);

			}
			else
			{
				// The floor table and service message removals sit in separate try blocks, so a
				// failure in one still lets the other run. Exceptions are discarded.
				try
				{
					gridFloorTableColumnHeaders.ColumnDefinitions.RemoveRange(floorTableLangIndex, 2);

					_FloorTableHeaderTextFromIndex(langIndex).Visibility = Visibility.Collapsed;
					_FloorTableHeaderSplitterFromIndex(langIndex).Visibility = Visibility.Collapsed;
				}
				catch (Exception ex)
				{
				}

				try
				{
					gridServiceMessagesColumnHeaders.ColumnDefinitions.RemoveRange(servMsgLangIndex, 2);

					_ServiceMessagesHeaderSplitterFromIndex(langIndex).Visibility = Visibility.Collapsed;
					_ServiceMessagesHeaderTextFromIndex(langIndex).Visibility = Visibility.Collapsed;
				}
				catch (Exception ex)
				{
				}

				// Subtracting 2 undoes the shift applied when the language was shown. Each
				// position has its own try, so one failing header does not stop the rest.
				for (int i = langIndex + 1; i < 8; i++)
				{
					try
					{
						_FloorTableHeaderTextFromIndex(i).SetValue(Grid.ColumnProperty, (int)_FloorTableHeaderTextFromIndex(i).GetValue(Grid.ColumnProperty) - 2);
						_FloorTableHeaderSplitterFromIndex(i).SetValue(Grid.ColumnProperty, (int)_FloorTableHeaderSplitterFromIndex(i).GetValue(Grid.ColumnProperty) - 2);

						_ServiceMessagesHeaderTextFromIndex(i).SetValue(Grid.ColumnProperty, (int)_ServiceMessagesHeaderTextFromIndex(i).GetValue(Grid.ColumnProperty) - 2);
						_ServiceMessagesHeaderSplitterFromIndex(i).SetValue(Grid.ColumnProperty, (int)_ServiceMessagesHeaderSplitterFromIndex(i).GetValue(Grid.ColumnProperty) - 2);
					}
					catch (Exception ex)
					{
					}
				}

				//SET COLUMN VALUE FOR 'first voice access' textblock
				spFirstFloor.SetValue(Grid.ColumnProperty, (int)spFirstFloor.GetValue(Grid.ColumnProperty) - 2);

			}

			// Column widths are recalculated only after the column set and header positions have
			// been updated.
			AdjustFloorTableColumnWidths();
			AdjustServiceMessagesColumnWidths();
		}

		/// <summary>
		/// Returns null instead of throwing when the DriveInfo constructor rejects the drive name.
		/// </summary>
		private DriveInfo _TryMakeDriveInfo(string driveName)
		{
			try { System.IO.DriveInfo info = new System.IO.DriveInfo(driveName); return info; }
			catch { return null; }
		}

		/// <summary>
		/// Shows the wait cursor and, while the drive is not ready, keeps offering Retry/Cancel.
		/// Cancel returns false. Any exception, such as one caused by a null dinfo, also returns
		/// false. The cursor is reset on every exit path.
		/// </summary>
		private bool CheckDriveAvailability(DriveInfo dinfo)
		{
			_SetWaitCursor(true);
			try
			{
				DialogResult dr = System.Windows.Forms.DialogResult.Retry;
				if (dinfo.IsReady == false)
				{
					// IsReady is re-read on each pass, so inserting media and pressing Retry ends
					// the loop and the method returns true.
					while (dr == System.Windows.Forms.DialogResult.Retry && dinfo.IsReady == false)
					{
						dr = System.Windows.Forms.MessageBox.Show(Global.Strings("INVALIDDEVICE"), Global.AppTitle, System.Windows.Forms.MessageBoxButtons.RetryCancel);
						if (dr == System.Windows.Forms.DialogResult.Cancel)
						{
							_SetWaitCursor(false);
							return false;
						}
					}
				}
			}
			catch
			{
				_SetWaitCursor(false);
				return false;
			}
			_SetWaitCursor(false);
			return true;
		}

		/// <summary>
		/// Returns an empty string when the file system name cannot be read, for example when the
		/// drive is not ready.
		/// </summary>
		private string ReadDriveFormat(DriveInfo dinfo)
		{
			try { return dinfo.DriveFormat; }
			catch { return ""; }
		}


		/// <summary>
		/// Non-removable drives pass without a format check. Removable drives pass when DriveFormat
		/// equals desiredFormat. Otherwise, including when dinfo is null, the user decides: Yes
		/// returns true, anything else returns false.
		/// </summary>
		private bool CheckDriveFormat(DriveInfo dinfo, string desiredFormat)
		{
			if (dinfo != null && dinfo.DriveType != System.IO.DriveType.Removable)//if HDD or other, return true !!
				return true;
			if (dinfo != null && dinfo.DriveFormat == desiredFormat)
				return true;
			if (Global.ShowYesNoMessageBox(Global.Strings("DriveNotFAT32"), System.Windows.MessageBoxImage.Exclamation) == System.Windows.MessageBoxResult.Yes)
				return true;
			return false;
		}

		private void FormatVolume(DriveInfo dinfo)
		{
			System.Windows.MessageBox.Show("sicuro ?");
		}

		/// <summary>
		/// Reloads every visible caption and tooltip from Global.Strings for the current language.
		/// It then refreshes the service message captions, the voice language headers and the image
		/// index combos, and finally redraws the selected screen.
		/// </summary>
		private void UpdateStrings()
		{

			tabMainEditor.Header = Global.Strings("TAB0");
			tabFloorTable.Header = Global.Strings("TAB2");
			tabImportExport.Header = Global.Strings("TAB3");

			mnuItemFileNewProject.Header = Global.Strings("NEW");
			btnNewProject.ToolTip = Global.Strings("NEW");

			mnuItemFileOpenProject.Header = Global.Strings("OPEN");
			btnOpenProject.ToolTip = Global.Strings("OPEN");

			mnuItemFileSaveProject.Header = Global.Strings("SAVE");
			mnuItemFileSaveProjectAs.Header = Global.Strings("SAVEAS");
			btnSaveProject.ToolTip = Global.Strings("SAVE");

			mnuItemFileExit.Header = Global.Strings("EXIT");


			// The tooltip follows the current toggle state, so it names the action the next click
			// will perform.
			if (btnToggleEnableRulers.IsChecked == true && btnToggleEnableRulers.IsChecked == true)
				btnToggleEnableRulers.ToolTip = Global.Strings("HIDE_RULERS");
			else
				btnToggleEnableRulers.ToolTip = Global.Strings("SHOW_RULERS");


			mnuItemOptions.Header = Global.Strings("OPTIONS");
			mnuItemOptionsLanguage.Header = Global.Strings("LANGUAGE");
			mnuItemOptionsConsolleFont.Header = Global.Strings("CONSOLLE_FONT");
			mnuItemOptionsViewHiddenProps.Header = Global.Strings("VIEW_HIDDEN_PROPS");
			mnuItemOptionsResolution.Header = Global.Strings("DEVICE_MODEL");

			tabGroupMainScreen.Header = Global.Strings("MainScreen");
			tabGroupEmergencyScreen.Header = Global.Strings("EmergencyScreen");

			// The enum name is reduced to digits for display: a name such as _90deg loses "deg"
			// and the leading underscore and becomes 90, shown as "{LCDPL}: 90°".
			string rotation = Global.CurrentDisplayRotation.ToString().Replace("deg", "").TrimStart('_');
			txbChangeDisplayRotation.Text = txbChangeDisplayRotation.Text = string.Format("{0}: {1}°", Global.Strings("LCDPL"), rotation);

			btnStartAnimation.ToolTip = Global.Strings("PLAYDIR");
			btnStopAnimation.ToolTip = Global.Strings("STOPDIR");
			btnStartAudio.ToolTip = Global.Strings("PLAYWAV");
			btnStopAudio.ToolTip = Global.Strings("STOPWAV");
			btnStartPlayList.ToolTip = Global.Strings("PLAYPLIST");
			btnStopPlayList.ToolTip = Global.Strings("STOPPLIST");

			txbChooseVoicerLangColumns.Text = Global.Strings("SelectedLangs");

			btnAddRect.ToolTip = Global.Strings("ADDNEWFIELD");
			btnAddNewAnimationRect.Header = Global.Strings("ADD_ANIMATION");
			btnAddNewImageRect.Header = Global.Strings("ADD_IMAGE");
			btnAddNewTextRect.Header = Global.Strings("ADD_TEXT");
			mnuRestoreHiddenStates.Header = Global.Strings("DELETED_STATES");
			btnRemoveRect.ToolTip = Global.Strings("REMOVEFIELD");
			btnRenameRect.ToolTip = Global.Strings("RENAMEFIELD");
			btnMoveFieldUp.ToolTip = Global.Strings("MOVE_FIELD_UP");
			btnMoveFieldDown.ToolTip = Global.Strings("MOVE_FIELD_DOWN");
			btnResetValue.ToolTip = Global.Strings("RESETVALUE");

			btnAlignObjectLeft.ToolTip = Global.Strings("ALIGN_LEFT");
			btnAlignObjectCenter.ToolTip = Global.Strings("ALIGN_CENTER");
			btnAlignObjectRight.ToolTip = Global.Strings("ALIGN_RIGHT");

			btnCopyFieldPropertiesFrom.ToolTip = Global.Strings("COPY_PROPS_FROM");
			btnCollapseAll.ToolTip = Global.Strings("COLLAPSE_ALL");

			// Both lock tooltips follow the button's checked state, so they always describe the
			// opposite of the current state.
			btnLockRectAutoSize.ToolTip = btnLockRectAutoSize.IsChecked == true ? Global.Strings("UNLOCK_RECT") : Global.Strings("LOCK_RECT");
			btnLockImageAutoSize.ToolTip = btnLockImageAutoSize.IsChecked == true ? Global.Strings("UNLOCK_IMAGE_SIZE") : Global.Strings("LOCK_IMAGE_SIZE");

			// The status text is cleared here and refilled further down with the export path only
			// when the import/export tab is selected.
			statusLabel.Text = "";

			groupBoxFloorTable.Header = Global.Strings("FloorTable").ToUpper();
			groupBoxServiceMessages.Header = Global.Strings("ServiceMessages").ToUpper();

			txbFloorTableMessageHeader.Text = Global.Strings("FLOORTEXT").ToUpper();
			txbFloorTableImageHeader.Text = Global.Strings("FLOORIMG").ToUpper();
			txbFloorTableDescriptionHeader.Text = Global.Strings("FLOORDESC").ToUpper();
			txbServMsgDescHeader.Text = Global.Strings("Description").ToUpper();

			// Service message captions are set before UpdateSynthLanguageColumns, which raises
			// property change notifications on the same items.
			UpdateServMsgCaptions();

			UpdateSynthLanguageColumns();

			txbFirstFloor.Text = string.Format("{0}: ", Global.Strings("FIRSTFLOOR"));  //ACCESSO PRIMO PIANO

			UpdateFloorTableImageIndexesCombos();

			// Every floor item's image index description is cleared after the combos have been
			// rebuilt for the new language.
			foreach (FloorTableItem it in Global.FloorTable.Items)
				it.FloorImageIndexDesc = "";

			if (tabMain.SelectedItem == tabImportExport)
				statusLabel.Text = string.Format("{0}{1}", Global.Strings("EXPORT_PATH"), Global.ExportPath);

			btnBrowse.Content = Global.Strings("BROWSE");
			lblExpProjNum.Text = Global.Strings("PROJ_NUM");
			btnImport.Content = Global.Strings("IMPORT");
			btnExport.Content = Global.Strings("EXPORT");

			// Each screen group refreshes its own texts and grid rows. The display is redrawn only
			// when a screen is selected.
			groupMainScreen.UpdateStrings();
			groupEmergencyScreen.UpdateStrings();


			groupMainScreen.RefreshGridItems();
			groupEmergencyScreen.RefreshGridItems();

			if (m_SelectedScreen != null)
				m_SelectedScreen.DrawDisplay();

		}

		/// <summary>
		/// A single try covers all assignments, so the first exception silently skips the remaining
		/// menu texts.
		/// </summary>
		private void UpdateContextMenuDescriptions()
		{
			try
			{
				mnuItemPicCtxUsed.Text = Global.Strings("Used");
				mnuItemPicCtxDateStyle.Text = Global.Strings("DateTextStyle");
				mnuItemPicCtxDateUseAsaxFmt.Text = Global.Strings("UseAngloSaxonFormat");
				mnuItemPicCtxFont.Text = Global.Strings("Font");
				mnuItemPicCtxFontColor.Text = Global.Strings("FontColor");
				mnuItemPicCtxTextGradient.Text = Global.Strings("Gradient");
				mnuItemPicCtxTextShadow.Text = Global.Strings("Shadow");
				mnuItemPicCtxTextScrolling.Text = Global.Strings("Scrolling");
				mnuItemPicCtxTextAlignment.Text = Global.Strings("TextAlignment");
				mnuItemPicCtxEnableAltText.Text = Global.Strings("TwoStateEnabled");
				mnuItemPicCtxPreviewText.Text = Global.Strings("PreviewText");
				mnuItemPicCtxAltPreviewText.Text = Global.Strings("PreviewText2");
				mnuItemPicCtxImageAnimationMode.Text = Global.Strings("AnimationMode");
				mnuItemPicCtxImageAnimationSpeed.Text = Global.Strings("AnimationSpeed");
				mnuItemPicCtxStaticImages.Text = Global.Strings("LiftArrow.Images");
				mnuItemPicCtxAnalogClockStyle.Text = Global.Strings("ClockFaceStyle");
				mnuItemPicCtxAnalogClockFormat.Text = Global.Strings("AnalogueClockFormat");
				mnuItemPicCtxVideoFormat.Text = Global.Strings("VideoFormat");
				mnuItemPicCtxMultimediaFiles.Text = Global.Strings("MediaFiles");
				mnuItemPicCtxSendBackward.Text = Global.Strings("SendBackwards");
				mnuItemPicCtxBackColor.Text = Global.Strings("BackgroundColor");
			}
			catch { }
		}

		/// <summary>
		/// Captions are bound to fixed item positions: 0 to 21 are always set, and 22 to 31 only
		/// for the TFT70P resolution. Items must therefore contain at least 22 entries, or 32 under
		/// TFT70P, or the indexer throws.
		/// </summary>
		public void UpdateServMsgCaptions()
		{
			Global.ServiceMessages.Items[0].SetValues(Global.Strings("SM_GOING_UP"));//"Going up";
			Global.ServiceMessages.Items[1].SetValues(Global.Strings("SM_GOING_DOWN"));//"Going down";
			Global.ServiceMessages.Items[2].SetValues(Global.Strings("SM_OUT_OF_SERVICE"));//"Out of service";
			Global.ServiceMessages.Items[3].SetValues(Global.Strings("SM_OVERLOADED"));//"Overloaded";
	   
			Global.ServiceMessages.Items[4].SetValues(Global.Strings("SM_TRITONAL_GONG"));//"Tritonal gong";
			Global.ServiceMessages.Items[5].SetValues(Global.Strings("SM_EMERGENCY"));//"Emergency security";
			Global.ServiceMessages.Items[6].SetValues(Global.Strings("SM_ALL_SIGNALED"));//"All signaled";
			Global.ServiceMessages.Items[7].SetValues(Global.Strings("SM_ALL_RECEIVED"));//"All received";

			Global.ServiceMessages.Items[ 8].SetValues(Global.Strings("SM_MAN_ANTI_INC"));// "Man manna-Antincendio";
			Global.ServiceMessages.Items[ 9].SetValues(Global.Strings("SM_MAINTENANCE"));// "Maintenance";
			Global.ServiceMessages.Items[10].SetValues(Global.Strings("SM_INDEP_SERVICE"));// "Indep. Service";
			Global.ServiceMessages.Items[11].SetValues(Global.Strings("SM_RESERVED_1"));// "Riservati (1)";

			Global.ServiceMessages.Items[12].SetValues(Global.Strings("SM_FULL_LOAD"));// "Full Load";
			Global.ServiceMessages.Items[13].SetValues(Global.Strings("SM_GONG_1_TONE"));// "1 tone gong";
			Global.ServiceMessages.Items[14].SetValues(Global.Strings("SM_GONG_2_TONES"));// "2 tones gong";
			Global.ServiceMessages.Items[15].SetValues(Global.Strings("SM_BIP_FOR_OVERLOADED"));//"surchargé BIPs";

			Global.ServiceMessages.Items[16].SetValues(Global.Strings("SM_DOORS_OPENING"));// "Doors opening";
			Global.ServiceMessages.Items[17].SetValues(Global.Strings("SM_DOORS_CLOSING"));// "Doors closing";

			// The four AUX entries share one translated word and differ only by the appended
			// number, giving, for example, "AUX 1" through "AUX 4" for an English "AUX".
			Global.ServiceMessages.Items[18].SetValues(Global.Strings("SM_AUX") + " 1");// "AUX 1";
			Global.ServiceMessages.Items[19].SetValues(Global.Strings("SM_AUX") + " 2");// "AUX 2";
			Global.ServiceMessages.Items[20].SetValues(Global.Strings("SM_AUX") + " 3");// "AUX 3";
			Global.ServiceMessages.Items[21].SetValues(Global.Strings("SM_AUX") + " 4");// "AUX 4";

			// Positions 22 to 31 exist as captions only for TFT70P. For other resolutions they
			// keep whatever values they already had.
			if (Properties.Settings.Default.Resolution == "TFT70P")
			{
				Global.ServiceMessages.Items[22].SetValues(Global.Strings("SM_EVACUATION"));// "Evacuation";    
				Global.ServiceMessages.Items[23].SetValues(Global.Strings("SM_FIRE_EVAC"));// "Fire Evacuation";
				Global.ServiceMessages.Items[24].SetValues(Global.Strings("SM_SPECIAL_ROUTE"));// "Special Route";
				Global.ServiceMessages.Items[25].SetValues(Global.Strings("SM_HOSPITAL"));// "Hospital";
				Global.ServiceMessages.Items[26].SetValues(Global.Strings("SM_INIT"));// "Init";
				Global.ServiceMessages.Items[27].SetValues(Global.Strings("SM_LEAVE"));// "Leave";
				Global.ServiceMessages.Items[28].SetValues(Global.Strings("SM_WAIT"));// "Wait";
				Global.ServiceMessages.Items[29].SetValues(Global.Strings("SM_SPEAK"));// "Speak";

				Global.ServiceMessages.Items[30].SetValues(Global.Strings("SM_NEXT_UP"));// "Next (up)";
				Global.ServiceMessages.Items[31].SetValues(Global.Strings("SM_NEXT_DOWN"));// "Next (down)";
			}
		}

		/// <summary>
		/// Returns early while the main screen group or its options are not yet available.
		/// Otherwise each floor table header reads "{VoicerMsg} ({column header})" and is copied to
		/// the matching service message header.
		/// </summary>
		public void UpdateSynthLanguageColumns()
		{
			if (groupMainScreen == null || groupMainScreen.MainOptions == null)
				return;

			txbFloorTableSynthLang0.Text = string.Format("{0} ({1})", Global.Strings("VoicerMsg"), gridFloorSynthWav0.Header);
			txbFloorTableSynthLang1.Text = string.Format("{0} ({1})", Global.Strings("VoicerMsg"), gridFloorSynthWav1.Header);
			txbFloorTableSynthLang2.Text = string.Format("{0} ({1})", Global.Strings("VoicerMsg"), gridFloorSynthWav2.Header);
			txbFloorTableSynthLang3.Text = string.Format("{0} ({1})", Global.Strings("VoicerMsg"), gridFloorSynthWav3.Header);
			txbFloorTableSynthLang4.Text = string.Format("{0} ({1})", Global.Strings("VoicerMsg"), gridFloorSynthWav4.Header);
			txbFloorTableSynthLang5.Text = string.Format("{0} ({1})", Global.Strings("VoicerMsg"), gridFloorSynthWav5.Header);
			txbFloorTableSynthLang6.Text = string.Format("{0} ({1})", Global.Strings("VoicerMsg"), gridFloorSynthWav6.Header);
			txbFloorTableSynthLang7.Text = string.Format("{0} ({1})", Global.Strings("VoicerMsg"), gridFloorSynthWav7.Header);

			// Only the first two service message voice columns take their header from the floor
			// table columns.
			gridServiceSynthWav0.Header = gridFloorSynthWav0.Header;
			gridServiceSynthWav1.Header = gridFloorSynthWav1.Header;
			txbServMsgSynthLang0.Text = txbFloorTableSynthLang0.Text;
			txbServMsgSynthLang1.Text = txbFloorTableSynthLang1.Text;
			txbServMsgSynthLang2.Text = txbFloorTableSynthLang2.Text;
			txbServMsgSynthLang3.Text = txbFloorTableSynthLang3.Text;
			txbServMsgSynthLang4.Text = txbFloorTableSynthLang4.Text;
			txbServMsgSynthLang5.Text = txbFloorTableSynthLang5.Text;
			txbServMsgSynthLang6.Text = txbFloorTableSynthLang6.Text;
			txbServMsgSynthLang7.Text = txbFloorTableSynthLang7.Text;

			// Raising property change notifications on every floor item and service message lets
			// bound cells refresh with the new texts.
			foreach (FloorTableItem fti in Global.FloorTable.Items)
				fti.RaiseOnPropertiesChanged();

			foreach (ServiceMessage fti in Global.ServiceMessages.Items)
				fti.RaiseOnPropertiesChanged();

		}

		/// <summary>
		/// Called once per progress step: the numSamplesRemaining argument is not used, and each
		/// call advances the bar by 1 until it reaches Maximum.
		/// </summary>
		public void NumSamplesRemainingCallback(int numSamplesRemaining)
		{
			if (statusProgressBar.Value < statusProgressBar.Maximum)
			{
				statusProgressBar.Value += 1;
				statusProgressBar.Refresh();
			}
		}

		/// <summary>
		/// Each toggle handler ignores senders that are not MenuItems and passes the IsChecked
		/// value the item has when Click is raised as the show/hide flag.
		/// </summary>
		private void btnToggleVoicerEn_Click(object sender, RoutedEventArgs e)
		{
			if (!(sender is System.Windows.Controls.MenuItem))
				return;

			ShowVoicerLanguage(TargetLanguages.En, (sender as System.Windows.Controls.MenuItem).IsChecked);
		}

		private void btnToggleVoicerIt_Click(object sender, RoutedEventArgs e)
		{
			if (!(sender is System.Windows.Controls.MenuItem))
				return;

			ShowVoicerLanguage(TargetLanguages.It, (sender as System.Windows.Controls.MenuItem).IsChecked);
		}

		private void btnToggleVoicerFr_Click(object sender, RoutedEventArgs e)
		{
			if (!(sender is System.Windows.Controls.MenuItem))
				return;

			ShowVoicerLanguage(TargetLanguages.Fr, (sender as System.Windows.Controls.MenuItem).IsChecked);
		}

		private void btnToggleVoicerDe_Click(object sender, RoutedEventArgs e)
		{
			if (!(sender is System.Windows.Controls.MenuItem))
				return;

			ShowVoicerLanguage(TargetLanguages.De, (sender as System.Windows.Controls.MenuItem).IsChecked);
		}

		private void btnToggleVoicerRu_Click(object sender, RoutedEventArgs e)
		{
			if (!(sender is System.Windows.Controls.MenuItem))
				return;

			ShowVoicerLanguage(TargetLanguages.Ru, (sender as System.Windows.Controls.MenuItem).IsChecked);
		}

		private void btnToggleVoicerEs_Click(object sender, RoutedEventArgs e)
		{
			if (!(sender is System.Windows.Controls.MenuItem))
				return;

			ShowVoicerLanguage(TargetLanguages.Es, (sender as System.Windows.Controls.MenuItem).IsChecked);
		}

		private void btnToggleVoicerPt_Click(object sender, RoutedEventArgs e)
		{
			if (!(sender is System.Windows.Controls.MenuItem))
				return;

			ShowVoicerLanguage(TargetLanguages.Pt, (sender as System.Windows.Controls.MenuItem).IsChecked);
		}

		private void btnToggleVoicerCz_Click(object sender, RoutedEventArgs e)
		{
			if (!(sender is System.Windows.Controls.MenuItem))
				return;

			ShowVoicerLanguage(TargetLanguages.Cz, (sender as System.Windows.Controls.MenuItem).IsChecked);
		}

		/// <summary>
		/// With no selected screen, neither the tooltip nor the ruler flag is changed.
		/// </summary>
		private void btnToggleEnableRulers_Checked(object sender, RoutedEventArgs e)
		{
			if (m_SelectedScreen == null)
				return;

			btnToggleEnableRulers.ToolTip = Global.Strings("HIDE_RULERS");
			EnableRulers(true);
			m_SelectedScreen.DrawDisplay();

		}

		private void btnToggleEnableRulers_Unchecked(object sender, RoutedEventArgs e)
		{
			if (m_SelectedScreen == null)
				return;

			btnToggleEnableRulers.ToolTip = Global.Strings("SHOW_RULERS");
			EnableRulers(false);
			m_SelectedScreen.DrawDisplay();
			tabMainEditor.Refresh();

		}

		/// <summary>
		/// Sets the global ruler flag first and then resizes the main picture, so the new size is
		/// computed with the updated flag.
		/// </summary>
		public void EnableRulers(bool enable)
		{
			LordaLia.Drawing.DisplayRects.Initialization.EnableMillimiteredRulers = enable;
			_ResizeMainPicture();
		}

        /// <summary>
        /// Each key press overwrites both flags. Only left Ctrl sets the Ctrl flag, while either
        /// Shift key sets the Shift flag. For example, pressing Ctrl and then Shift leaves
        /// m_IsCtrlPressed false and m_IsMaiuscPressed true.
        /// </summary>
        private void tabMainEditor_KeyDown(object sender, System.Windows.Input.KeyEventArgs e)
        {
			m_IsCtrlPressed = e.Key == Key.LeftCtrl;
			m_IsMaiuscPressed = e.Key == Key.LeftShift || e.Key == Key.RightShift;
            picImage.Invalidate();
        }

		/// <summary>
		/// Releasing any key clears both modifier flags, and the picture is repainted so it
		/// reflects the change.
		/// </summary>
		private void tabMainEditor_KeyUp(object sender, System.Windows.Input.KeyEventArgs e)
		{
			m_IsCtrlPressed = false;
			m_IsMaiuscPressed = false;
			picImage.Invalidate();
		}

		/// <summary>
		/// Re-selecting the current resolution only restores the check mark. If the user declines
		/// replacing the project, the item is unchecked. Otherwise the TFT28P default project is
		/// loaded with the current rotation while all controls are disabled.
		/// </summary>
		private void mnuItemOptionsResolution28_Click(object sender, RoutedEventArgs e)
		{
			if (Properties.Settings.Default.Resolution == "TFT28P")
			{
				mnuItemOptionsResolution28.IsChecked = true;
				return;
			}

			if (_CanReplaceCurrentProject() == false)
			{
				mnuItemOptionsResolution28.IsChecked = false;
				return;
			}

			EnableAllControls(false);
			try
			{
				LoadDefaultProject("TFT28P", Global.CurrentDisplayRotation, false);
			}
			catch(Exception ex)
			{
				// A load failure is shown to the user and logged, and the method then continues
				// normally.
				System.Windows.MessageBox.Show(ex.Message, Global.AppTitle, MessageBoxButton.OK, MessageBoxImage.Error);
				Global.Log(string.Format("LoadDefaultProject() error in mnuItemOptionsResolution28_Click() => {0}", ex.Message));
			}

			// Controls are re-enabled after both a successful load and a caught failure.
			EnableAllControls(true);
		}
	}
}
