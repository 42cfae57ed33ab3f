/*
 * Keeps a per-orientation copy of the open project in temporary ".ssd" files and arranges the
 * header columns of the floor table and the service-message table. The backup name depends only on
 * whether the rotation is 0°/180° or 90°/270° and on the layout style. BackupCurrentView writes
 * that file and RestorePreviousView loads and deletes it, so one backup is consumed by one
 * restore. The column methods keep the eight voice-language menu toggles, the visible language
 * grids and the Grid.Column positions of the header text blocks and splitters in step. Inserting
 * or removing column definitions always comes with a matching ±2 shift of the header elements'
 * column indices.
 */
using Microsoft;
using Microsoft.Win32;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Runtime.InteropServices;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Activation;
using System.Runtime.Remoting.Contexts;
using System.Runtime.Remoting.Channels;
using System.Runtime.Remoting.Lifetime;
using System.Runtime.Remoting.Messaging;
using System.Runtime.Remoting.Metadata;
using System.Runtime.Remoting.Proxies;
using System.Runtime.Remoting.Services;
using System.Runtime.Serialization.Formatters;
using System.Security;
using System.Windows;
using System.Windows.Controls;
using TFTDisplayEditor_7_inches.DisplayRects;
using TFTDisplayEditor_7_inches.Properties;
using LordaLia.Drawing.DisplayRects;
using LordaLia.Wpf.Controls;
using VerticalAlignment = System.Windows.VerticalAlignment;

namespace TFTDisplayEditor_7_inches
{
    /// <summary>
    ///     MainWindow.xaml의 상호 작용 논리
    /// </summary>
    public partial class MainWindow : Window
    {
		#region Backup and restore current view to switch between landscape and portrait orientations

		/// <summary>
		/// Make backup of current view in a temporary file.
		/// </summary>
		private void BackupCurrentView()
		{
			// Prevent backup if is a newly created DLS.
			if (this.Title == Global.AppTitle || this.Title == string.Format("{0}  (*)", Global.AppTitle))
			{
				return; // Nothing to save actually.
			}

			// _0deg and _180deg share the "_0deg" tag, and _90deg and _270deg share "_90deg". Two
			// rotations with the same aspect therefore share one backup file per style. Because
			// the tag already starts with an underscore, the name has a double underscore, e.g.
			// "temp__0deg_" followed by the style.
			var providedTag = groupMainScreen.Mode.LCDRotation == StandardRotations._0deg || groupMainScreen.Mode.LCDRotation == StandardRotations._180deg ? "_0deg" : "_90deg";
			// The name is a relative path, so File.Exists, SaveProject and File.Delete all resolve
			// it against the process's current directory.
			string tFileName = string.Format("temp_{0}_{1}.ssd", providedTag, groupMainScreen.Mode.ID_Style);

			// Any exception from the existence check or the save is discarded, so a failed backup
			// never interrupts the caller.
			try
			{
				// An existing file is never overwritten. The first backup for an aspect and style
				// stays until RestorePreviousView deletes it.
				if (!File.Exists(tFileName))
				{
					SaveProject(null, tFileName, true, false, false);
				}
			}
			catch { }
		}

		/// <summary>
		/// Restore (if it is the case) previous view from temporary file.
		/// </summary>
		private void RestorePreviousView()
		{
			// Prevent restore if is a newly created DLS.
			if (this.Title == Global.AppTitle || this.Title == string.Format("{0}  (*)", Global.AppTitle))
			{
				return; // Nothing to load actually.
			}

			// The name must be built exactly as in BackupCurrentView, from the current rotation
			// and style, or the restore finds no file and does nothing.
			var providedTag = groupMainScreen.Mode.LCDRotation == StandardRotations._0deg || groupMainScreen.Mode.LCDRotation == StandardRotations._180deg ? "_0deg" : "_90deg";
			string tFileName = string.Format("temp_{0}_{1}.ssd", providedTag, groupMainScreen.Mode.ID_Style);

			try
			{
				if (File.Exists(tFileName))
				{
					// The delete runs only after LoadProject returns. If loading throws, the catch
					// below skips the delete and the backup file stays on disk.
					LoadProject(tFileName, true);

					SyncZoomValues();

					// Removing the file lets the next BackupCurrentView for this aspect and style
					// write a fresh copy, since it skips names that already exist.
					File.Delete(tFileName);
				}
			}
			catch { }
		}

		/// <summary>
		/// Check if a backup file exists to eventually restore it.
		/// </summary>
		private bool IsThereBackupForView(StandardRotations desiredRotation)
		{
			// The aspect comes from the rotation being asked about, but the style is still the
			// current one. For example, asking about _270deg checks the same "_90deg" file for the
			// current ID_Style.
			var providedTag = desiredRotation == StandardRotations._0deg || desiredRotation == StandardRotations._180deg ? "_0deg" : "_90deg";
			string tFileName = string.Format("temp_{0}_{1}.ssd", providedTag, groupMainScreen.Mode.ID_Style);

			return File.Exists(tFileName);
		}

		/// <summary>
		/// Remove any backup file eventually remained in app's folder.
		/// </summary>
		private void CleanBackupFiles()
		{
			// Sixteen names, one for each of the four rotations with each of the four layout
			// styles, formatted from the values' text names.
			string[] backupFilesList = new string[]
			{
				// 0°, 90°, 180°, 270°.
				string.Format("temp_{0}_{1}.ssd", StandardRotations._0deg, LAYOUT_STYLE.Style0),
				string.Format("temp_{0}_{1}.ssd", StandardRotations._90deg, LAYOUT_STYLE.Style0),
				string.Format("temp_{0}_{1}.ssd", StandardRotations._180deg, LAYOUT_STYLE.Style0),
				string.Format("temp_{0}_{1}.ssd", StandardRotations._270deg, LAYOUT_STYLE.Style0),

				string.Format("temp_{0}_{1}.ssd", StandardRotations._0deg, LAYOUT_STYLE.Style1),
				string.Format("temp_{0}_{1}.ssd", StandardRotations._90deg, LAYOUT_STYLE.Style1),
				string.Format("temp_{0}_{1}.ssd", StandardRotations._180deg, LAYOUT_STYLE.Style1),
				string.Format("temp_{0}_{1}.ssd", StandardRotations._270deg, LAYOUT_STYLE.Style1),

				string.Format("temp_{0}_{1}.ssd", StandardRotations._0deg, LAYOUT_STYLE.Style2),
				string.Format("temp_{0}_{1}.ssd", StandardRotations._90deg, LAYOUT_STYLE.Style2),
				string.Format("temp_{0}_{1}.ssd", StandardRotations._180deg, LAYOUT_STYLE.Style2),
				string.Format("temp_{0}_{1}.ssd", StandardRotations._270deg, LAYOUT_STYLE.Style2),

				string.Format("temp_{0}_{1}.ssd", StandardRotations._0deg, LAYOUT_STYLE.Style3),
				string.Format("temp_{0}_{1}.ssd", StandardRotations._90deg, LAYOUT_STYLE.Style3),
				string.Format("temp_{0}_{1}.ssd", StandardRotations._180deg, LAYOUT_STYLE.Style3),
				string.Format("temp_{0}_{1}.ssd", StandardRotations._270deg, LAYOUT_STYLE.Style3)
			};

			// Each delete has its own try, so a file that cannot be removed does not stop the
			// remaining names from being tried.
			foreach (string tFileName in backupFilesList)
			{
				try
				{
					if (File.Exists(tFileName))
					{
						File.Delete(tFileName);
					}
				}
				catch { }
			}
		}

		private void SyncZoomValues()
		{
		}

		/// <summary>
		/// Sync image on options toolbar according to the LCD rotation.
		/// </summary>
		private void SyncOptionsImage()
		{
			// Every rotation reuses the Style0 image for that angle. A value outside the four
			// cases leaves the previous image and text unchanged.
			switch (groupMainScreen.Mode.LCDRotation)
			{
				case StandardRotations._0deg:
					imgChangeDisplayRotation.Source = imgDeg0Style0.Source;
					txbChangeDisplayRotation.Text = string.Format("{0}: {1}", Global.Strings("LCDPL"), "0°");
					break;

				case StandardRotations._90deg:
					imgChangeDisplayRotation.Source = imgDeg90Style0.Source;
					txbChangeDisplayRotation.Text = string.Format("{0}: {1}", Global.Strings("LCDPL"), "90°");
					break;

				case StandardRotations._180deg:
					imgChangeDisplayRotation.Source = imgDeg180Style0.Source;
					txbChangeDisplayRotation.Text = string.Format("{0}: {1}", Global.Strings("LCDPL"), "180°");
					break;

				case StandardRotations._270deg:
					imgChangeDisplayRotation.Source = imgDeg270Style0.Source;
					txbChangeDisplayRotation.Text = string.Format("{0}: {1}", Global.Strings("LCDPL"), "270°");
					break;
			}
		}
		#endregion

		#region GPO columns handling

		private void InitVoicerLangColumns()
		{
			// Starting state: language slots 0–2 are shown in both tables and slots 3–7 are
			// collapsed, matching the toggles set below.
			gridFloorSynthWav0.Visibility = Visibility.Visible;
			gridFloorSynthWav1.Visibility = Visibility.Visible;
			gridFloorSynthWav2.Visibility = Visibility.Visible;
			gridFloorSynthWav3.Visibility = Visibility.Collapsed;
			gridFloorSynthWav4.Visibility = Visibility.Collapsed;
			gridFloorSynthWav5.Visibility = Visibility.Collapsed;
			gridFloorSynthWav6.Visibility = Visibility.Collapsed;
			gridFloorSynthWav7.Visibility = Visibility.Collapsed;

			gridServiceSynthWav0.Visibility = Visibility.Visible;
			gridServiceSynthWav1.Visibility = Visibility.Visible;
			gridServiceSynthWav2.Visibility = Visibility.Visible;
			gridServiceSynthWav3.Visibility = Visibility.Collapsed;
			gridServiceSynthWav4.Visibility = Visibility.Collapsed;
			gridServiceSynthWav5.Visibility = Visibility.Collapsed;
			gridServiceSynthWav6.Visibility = Visibility.Collapsed;
			gridServiceSynthWav7.Visibility = Visibility.Collapsed;

			// The toggles must agree with the visible grids, because the column-index helpers and
			// _ReallocVoicerLangColumn read IsChecked to decide the current layout.
			btnToggleVoicerEn.IsChecked = true;
			btnToggleVoicerIt.IsChecked = true;
			btnToggleVoicerFr.IsChecked = true;
			btnToggleVoicerDe.IsChecked = false;
			btnToggleVoicerRu.IsChecked = false;
			btnToggleVoicerEs.IsChecked = false;
			btnToggleVoicerPt.IsChecked = false;
			btnToggleVoicerCz.IsChecked = false;

			// Ten definitions are removed, two (header and splitter) for each of the five
			// collapsed languages 3–7, starting at column 12.
			gridFloorTableColumnHeaders.ColumnDefinitions.RemoveRange(12, 10);
			txbFloorTableSynthLang3.Visibility = Visibility.Collapsed;
			gsSynthMsg3.Visibility = Visibility.Collapsed;
			txbFloorTableSynthLang4.Visibility = Visibility.Collapsed;
			gsSynthMsg4.Visibility = Visibility.Collapsed;
			txbFloorTableSynthLang5.Visibility = Visibility.Collapsed;
			gsSynthMsg5.Visibility = Visibility.Collapsed;
			txbFloorTableSynthLang6.Visibility = Visibility.Collapsed;
			gsSynthMsg6.Visibility = Visibility.Collapsed;
			txbFloorTableSynthLang7.Visibility = Visibility.Collapsed;
			gsSynthMsg7.Visibility = Visibility.Collapsed;
			// After the removal, spFirstFloor is placed at column 12, the first index past the
			// columns kept by the RemoveRange above.
			spFirstFloor.SetValue(Grid.ColumnProperty, 12);

			// Same pairing as the floor table: the five hidden languages give ten columns, removed
			// here starting at column 7.
			gridServiceMessagesColumnHeaders.ColumnDefinitions.RemoveRange(7, 10);
			txbServMsgSynthLang3.Visibility = Visibility.Collapsed;
			gsSynthServMsg3.Visibility = Visibility.Collapsed;
			txbServMsgSynthLang4.Visibility = Visibility.Collapsed;
			gsSynthServMsg4.Visibility = Visibility.Collapsed;
			txbServMsgSynthLang5.Visibility = Visibility.Collapsed;
			gsSynthServMsg5.Visibility = Visibility.Collapsed;
			txbServMsgSynthLang6.Visibility = Visibility.Collapsed;
			gsSynthServMsg6.Visibility = Visibility.Collapsed;
			txbServMsgSynthLang7.Visibility = Visibility.Collapsed;
			gsSynthServMsg7.Visibility = Visibility.Collapsed;
		}

		private void _ReallocVoicerLangColumn(TargetLanguages lang, bool enable, MenuItem relatedToggleButton)
		{
			// ShowVoicerLanguage runs only when the toggle changes state, so repeated calls with
			// the same value never insert or remove columns twice. The toggle is updated first, so
			// any toggle state read during ShowVoicerLanguage already reflects the change.
			if (enable)
			{
				if (relatedToggleButton.IsChecked == false)
				{
					relatedToggleButton.IsChecked = true;

					// Need to reallocate visible columns
					ShowVoicerLanguage(lang, true);
				}
			}
			else
			{
				if (relatedToggleButton.IsChecked == true)
				{
					relatedToggleButton.IsChecked = false;

					// Need to reallocate visible columns
					ShowVoicerLanguage(lang, false);
				}
			}
		}

		/// <summary>
		/// The array must hold at least eight entries, or indexing throws. Languages are applied
		/// one at a time in En…Cz order, so each call sees the toggles already changed by the
		/// earlier ones.
		/// </summary>
		private void ReallocVoicerLangColumns(bool[] visibileLangs)
		{
			// N.B.: visibleLangs starts from index 0 to 7 with this order:
			//	0 -> en
			//	1 -> it
			//	2 -> fr
			//	3 -> de
			//	4 -> ru
			//	5 -> es
			//	6 -> pt
			//	7 -> cz

			_ReallocVoicerLangColumn(TargetLanguages.En, visibileLangs[0], btnToggleVoicerEn);
			_ReallocVoicerLangColumn(TargetLanguages.It, visibileLangs[1], btnToggleVoicerIt);
			_ReallocVoicerLangColumn(TargetLanguages.Fr, visibileLangs[2], btnToggleVoicerFr);
			_ReallocVoicerLangColumn(TargetLanguages.De, visibileLangs[3], btnToggleVoicerDe);
			_ReallocVoicerLangColumn(TargetLanguages.Ru, visibileLangs[4], btnToggleVoicerRu);
			_ReallocVoicerLangColumn(TargetLanguages.Es, visibileLangs[5], btnToggleVoicerEs);
			_ReallocVoicerLangColumn(TargetLanguages.Pt, visibileLangs[6], btnToggleVoicerPt);
			_ReallocVoicerLangColumn(TargetLanguages.Cz, visibileLangs[7], btnToggleVoicerCz);
		}

		private int _CalcFloorTableLangColumnIndex(TargetLanguages lang)
		{
			// The fixed columns before the first language pair number 2 for the "TFT43P" and
			// "TFT28P" resolutions (no description column) and 4 otherwise. Each checked language
			// adds two columns, its header and its splitter.
			int tBaseIndex = (Properties.Settings.Default.Resolution == "TFT43P" || Properties.Settings.Default.Resolution == "TFT28P") ? 2 : 4;

			// Each checked language adds 2 before its own test, so the result counts the asked-for
			// language's own pair when it is checked. Example: a resolution other than
			// TFT43P/TFT28P, with En and Fr checked and It unchecked, gives 4+2+0+2 = 8 for Fr.
			if (btnToggleVoicerEn.IsChecked)
			{
				tBaseIndex += 2;
			}
			// The scan stops at the requested language, so languages after it in the En…Cz order
			// never affect its index.
			if (lang == TargetLanguages.En)
			{
				return tBaseIndex;
			}

			if (btnToggleVoicerIt.IsChecked)
			{
				tBaseIndex += 2;
			}
			if (lang == TargetLanguages.It)
			{
				return tBaseIndex;
			}

			if (btnToggleVoicerFr.IsChecked)
			{
				tBaseIndex += 2;
			}
			if (lang == TargetLanguages.Fr)
			{
				return tBaseIndex;
			}

			if (btnToggleVoicerDe.IsChecked)
			{
				tBaseIndex += 2;
			}
			if (lang == TargetLanguages.De)
			{
				return tBaseIndex;
			}

			if (btnToggleVoicerRu.IsChecked)
			{
				tBaseIndex += 2;
			}
			if (lang == TargetLanguages.Ru)
			{
				return tBaseIndex;
			}

			if (btnToggleVoicerEs.IsChecked)
			{
				tBaseIndex += 2;
			}
			if (lang == TargetLanguages.Es)
			{
				return tBaseIndex;
			}

			if (btnToggleVoicerPt.IsChecked)
			{
				tBaseIndex += 2;
			}
			if (lang == TargetLanguages.Pt)
			{
				return tBaseIndex;
			}

			if (btnToggleVoicerCz.IsChecked)
			{
				tBaseIndex += 2;
			}
			if (lang == TargetLanguages.Cz)
			{
				return tBaseIndex;
			}

			// Reached only for a value outside the eight languages. It then returns the base plus
			// 2 for every checked toggle.
			return tBaseIndex;
		}

		/// <summary>
		/// Same scan as the floor table but with no fixed leading columns. With En and Fr checked
		/// and It unchecked, Fr yields 0+2+0+2 = 4.
		/// </summary>
		private int _CalcServiceMessagesLangColumnIndex(TargetLanguages lang)
		{
			int tBaseIndex = 0;

			if (btnToggleVoicerEn.IsChecked)
			{
				tBaseIndex += 2;
			}
			if (lang == TargetLanguages.En)
			{
				return tBaseIndex;
			}

			if (btnToggleVoicerIt.IsChecked)
			{
				tBaseIndex += 2;
			}
			if (lang == TargetLanguages.It)
			{
				return tBaseIndex;
			}

			if (btnToggleVoicerFr.IsChecked)
			{
				tBaseIndex += 2;
			}
			if (lang == TargetLanguages.Fr)
			{
				return tBaseIndex;
			}

			if (btnToggleVoicerDe.IsChecked)
			{
				tBaseIndex += 2;
			}
			if (lang == TargetLanguages.De)
			{
				return tBaseIndex;
			}

			if (btnToggleVoicerRu.IsChecked)
			{
				tBaseIndex += 2;
			}
			if (lang == TargetLanguages.Ru)
			{
				return tBaseIndex;
			}

			if (btnToggleVoicerEs.IsChecked)
			{
				tBaseIndex += 2;
			}
			if (lang == TargetLanguages.Es)
			{
				return tBaseIndex;
			}

			if (btnToggleVoicerPt.IsChecked)
			{
				tBaseIndex += 2;
			}
			if (lang == TargetLanguages.Pt)
			{
				return tBaseIndex;
			}

			if (btnToggleVoicerCz.IsChecked)
			{
				tBaseIndex += 2;
			}
			if (lang == TargetLanguages.Cz)
			{
				return tBaseIndex;
			}

			return tBaseIndex;
		}

		private TextBlock _FloorTableHeaderTextFromIndex(int index)
		{
			switch (index)
			{
				// Indices outside 0–7 fall back to slot 0 instead of throwing. The three helpers
				// below follow the same rule.
				default:
					return txbFloorTableSynthLang0;

				case 0:
					return txbFloorTableSynthLang0;

				case 1:
					return txbFloorTableSynthLang1;

				case 2:
					return txbFloorTableSynthLang2;

				case 3:
					return txbFloorTableSynthLang3;

				case 4:
					return txbFloorTableSynthLang4;

				case 5:
					return txbFloorTableSynthLang5;

				case 6:
					return txbFloorTableSynthLang6;

				case 7:
					return txbFloorTableSynthLang7;
			}
		}

		private TextBlock _ServiceMessagesHeaderTextFromIndex(int index)
		{
			switch (index)
			{
				default:
					return txbServMsgSynthLang0;

				case 0:
					return txbServMsgSynthLang0;

				case 1:
					return txbServMsgSynthLang1;

				case 2:
					return txbServMsgSynthLang2;

				case 3:
					return txbServMsgSynthLang3;

				case 4:
					return txbServMsgSynthLang4;

				case 5:
					return txbServMsgSynthLang5;

				case 6:
					return txbServMsgSynthLang6;

				case 7:
					return txbServMsgSynthLang7;
			}
		}

		private GridSplitter _FloorTableHeaderSplitterFromIndex(int index)
		{
			switch (index)
			{
				default:
					return gsSynthMsg0;

				case 0:
					return gsSynthMsg0;

				case 1:
					return gsSynthMsg1;

				case 2:
					return gsSynthMsg2;

				case 3:
					return gsSynthMsg3;

				case 4:
					return gsSynthMsg4;

				case 5:
					return gsSynthMsg5;

				case 6:
					return gsSynthMsg6;

				case 7:
					return gsSynthMsg7;
			}
		}

		private GridSplitter _ServiceMessagesHeaderSplitterFromIndex(int index)
		{
			switch (index)
			{
				default:
					return gsSynthServMsg0;

				case 0:
					return gsSynthServMsg0;

				case 1:
					return gsSynthServMsg1;

				case 2:
					return gsSynthServMsg2;

				case 3:
					return gsSynthServMsg3;

				case 4:
					return gsSynthServMsg4;

				case 5:
					return gsSynthServMsg5;

				case 6:
					return gsSynthServMsg6;

				case 7:
					return gsSynthServMsg7;
			}
		}

		public void ShowFloorImageColumn(bool show)
		{
			// Only visibility changes here. No column definitions are added or removed, so the
			// other headers keep their Grid.Column values.
			Visibility tVis = show ? Visibility.Visible : Visibility.Collapsed;
			gridFloorImageIndex.Visibility = tVis;
			txbFloorTableImageHeader.Visibility = tVis;
		}

		public void ShowFloorDescriptionColumn(bool show)
		{
			Visibility tVis = show ? Visibility.Visible : Visibility.Collapsed;

			// Nothing to do.
			if (gridFloorDescription.Visibility == tVis) return;

			// The description header and its splitter occupy columns 4 and 5. A startAt of -1
			// makes the shift loops start at slot 0, so all eight language pairs move.
			int startIndex = 4;
			int startAt = -1;

			// The early return above matters: without it a repeated call would insert or remove a
			// second pair of columns and shift every header by another 2.
			gridFloorDescription.Visibility = tVis;

			if (show)
			{
				// The description column is star-sized with an 80-pixel minimum, and the splitter
				// column is a fixed 3 pixels wide.
				gridFloorTableColumnHeaders.ColumnDefinitions.Insert(startIndex, new ColumnDefinition() { Width = new GridLength(1.0, GridUnitType.Star), MinWidth = 80 });	// txbFloorTableDescriptionHeader
				gridFloorTableColumnHeaders.ColumnDefinitions.Insert(startIndex + 1, new ColumnDefinition() { Width = new GridLength(3) });		// gsFirstFloor

				txbFloorTableDescriptionHeader.Visibility = Visibility.Visible;
				gsFirstFloor.Visibility = Visibility.Visible;

				txbFloorTableDescriptionHeader.SetValue(Grid.ColumnProperty, startIndex);
				gsFirstFloor.SetValue(Grid.ColumnProperty, startIndex + 1);

				// Every language header and splitter is shifted, including collapsed ones, so
				// their stored columns stay right for when they are shown again. For example, a
				// header at column 6 moves to 8.
				for (int i = startAt + 1; i < 8; i++)
				{
					_FloorTableHeaderTextFromIndex(i).SetValue(Grid.ColumnProperty, (int)_FloorTableHeaderTextFromIndex(i).GetValue(Grid.ColumnProperty) + 2);
					_FloorTableHeaderSplitterFromIndex(i).SetValue(Grid.ColumnProperty, (int)_FloorTableHeaderSplitterFromIndex(i).GetValue(Grid.ColumnProperty) + 2);
				}
				spFirstFloor.SetValue(Grid.ColumnProperty, (int)spFirstFloor.GetValue(Grid.ColumnProperty) + 2);
			}
			else
			{
				// The mirror of the insert above: the same two columns at 4 and 5 are removed, and
				// every header moves back by 2.
				gridFloorTableColumnHeaders.ColumnDefinitions.RemoveRange(startIndex, 2);										// txbFloorTableDescriptionHeader and gsFirstFloor

				txbFloorTableDescriptionHeader.Visibility = Visibility.Collapsed;
				gsFirstFloor.Visibility = Visibility.Collapsed;

				for (int i = startAt + 1; i < 8; i++)
				{
					_FloorTableHeaderTextFromIndex(i).SetValue(Grid.ColumnProperty, (int)_FloorTableHeaderTextFromIndex(i).GetValue(Grid.ColumnProperty) - 2);
					_FloorTableHeaderSplitterFromIndex(i).SetValue(Grid.ColumnProperty, (int)_FloorTableHeaderSplitterFromIndex(i).GetValue(Grid.ColumnProperty) - 2);
				}
				spFirstFloor.SetValue(Grid.ColumnProperty, (int)spFirstFloor.GetValue(Grid.ColumnProperty) - 2);
			}

			// Widths are recomputed after both the insert and the remove paths, once the column
			// indices are final.
			AdjustFloorTableColumnWidths();
		}
		#endregion
	}
}
