/*
 * Handles resolution switching, keyboard shortcuts, hiding a parameter, resetting to a new project
 * and locking controls while work runs. A resolution click first asks _CanReplaceCurrentProject.
 * It then disables controls with EnableAllControls(false) and loads that resolution's default
 * project. Controls are enabled again afterwards, since load errors are caught, shown and logged.
 * _ResetProject stops playback, clears undo/redo history and library state, rebuilds both screen
 * groups and loads the portrait and landscape defaults.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using Microsoft.Win32;
using System.ComponentModel;
using System.Net.NetworkInformation;
using System.Windows.Interop;
using System.Windows.Media.Animation;
using System.Runtime.CompilerServices;
using System.Windows.Threading;

using LordaLia.Drawing.DisplayRects;
using LordaLia.Wpf.Controls;
using System.Security.Cryptography;


namespace TFTDisplayEditor_7_inches
{
    public partial class MainWindow : Window
    {
		#region Resolution menu commands

		private void mnuItemOptionsResolution43_Click(object sender, RoutedEventArgs e)
		{
			// Nothing is reloaded when the chosen resolution is already active; the item is just
			// set checked again.
			if (Properties.Settings.Default.Resolution == "TFT43P")
			{
				mnuItemOptionsResolution43.IsChecked = true;	// Upgrade in case of older versions with old settings
				return;
			}

			// If the user cancels the save prompt, the item is unchecked and the current project
			// stays loaded.
			if (!_CanReplaceCurrentProject())
			{
				mnuItemOptionsResolution43.IsChecked = false;
				return;
			}

			// EnableAllControls(true) runs after the catch, so a failing load still leaves the
			// window usable.
			EnableAllControls(false);
			try
			{
				LoadDefaultProject("TFT43P", Global.CurrentDisplayRotation, false);	// Load Default project for 4.3"
			}
			catch (Exception error)
			{
				MessageBox.Show(error.Message, Global.AppTitle, MessageBoxButton.OK, MessageBoxImage.Error);
				Global.Log(String.Format("LoadDefaultProject() error in mnuItemOptionsResolution43_Click() => {0}", error.Message));
			}
			EnableAllControls(true);
		}

		private void mnuItemOptionsResolution7_Click(object sender, RoutedEventArgs e)
		{
			// Same flow as the 4.3" handler for TFT70P, with the work in an else branch instead of
			// an early return.
			if ( Properties.Settings.Default.Resolution == "TFT70P" )
				mnuItemOptionsResolution7.IsChecked = true;	// Upgrade in case of older versions with old settings
			else
			{
				if (!_CanReplaceCurrentProject( ))
				{
					mnuItemOptionsResolution7.IsChecked = false;
					return;
				}

				EnableAllControls(false);
				try
				{
					LoadDefaultProject("TFT70P", Global.CurrentDisplayRotation, false);
				}
				catch (Exception error)
				{
					MessageBox.Show(error.Message, Global.AppTitle, MessageBoxButton.OK, MessageBoxImage.Error);
					Global.Log(String.Format("LoadDefaultProject() error in mnuItemOptionsResolution7_Click() => {0}", error.Message));
				}
				EnableAllControls(true);
			}
		}

		#endregion
		#region Handle Window KeyDown

		private void Window_KeyDown(object sender, KeyEventArgs e)
		{
            // The test is an exact match, so only Ctrl alone counts; Ctrl+Shift+Z goes to
            // picImage_KeyDown, and Ctrl with any key other than Z or Y does nothing.
            if (e.KeyboardDevice.Modifiers == ModifierKeys.Control)
            {
                // Verify for Undo/Redo
                if (e.Key == Key.Z)
                {
                    // Button handlers are called directly with null sender and args, so they must
                    // not depend on either.
                    btnUndo_Click(null, null);
                }
                else if (e.Key == Key.Y)
                {
                    btnRedo_Click(null, null);
                }
            }
            else
                picImage_KeyDown(sender, e);		// Just some movements with Display objects
		}

        private void menuItemHiddenState_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // The parameter is read from the menu item's DataContext; any exception here, from
                // hiding or from the undo backup, is swallowed by the empty catch.
                TargetDisplayParameter parameter = (sender as MenuItem).DataContext as TargetDisplayParameter;
                if (parameter == null)
                    return;
                m_SelectedScreen.ShowParameter(parameter, false);
                // The hide is recorded for undo under the "{ADDED}" tag.
                UndoRedoBackupAction(parameter, "{ADDED}");
            }
            catch { }        // Ignore this error
        }

		#endregion
		#region New Project

		/// <summary>
		/// realloc also reloads styles for the saved resolution and resizes the floor table (64
		/// entries from MIN_FIRST_FLOOR) and service messages; with holdCurrentDisplayRotation
		/// false, rotation returns to 0 degrees before the picture is resized.
		/// </summary>
		private void _ResetProject(bool realloc, bool holdCurrentDisplayRotation)
		{
            // Stop Play List, Animaton and Audio
            btnStopPlayList_Click(null, null);
            btnStopAnimation_Click(null, null);
            btnStopAudio_Click(null, null);

            // Clean Backup Files from Temp folder
            CleanBackupFiles();

            // The undo history belongs to the project that is replaced
            m_UndoableActions.Clear();
            m_RedoableActions.Clear();
            btnUndo.IsEnabled = false;
            btnRedo.IsEnabled = false;

			// The library is reset before groups are cleared and defaults loaded, so the new
			// project starts from fresh library state.
			LordaLia.Drawing.DisplayRects.Initialization.ResetLibrary();

			Global.LoadedProjectVersion = Global.StringVersion2NumericVersion("6.2.0.1");	// Reset to Project Editor current Version
			if ( realloc )
			{
				Global.DefaultValues.LoadStyles(Properties.Settings.Default.Resolution);
                Global.FloorTable.Realloc(64, ClsFloorTable.MIN_FIRST_FLOOR);
				Global.ServiceMessages.Realloc(Global.ServiceMessagesCount);
			}
			groupMainScreen.Clear();
			groupEmergencyScreen.Clear();

			if (!holdCurrentDisplayRotation)
				Global.RotateDisplayRes(StandardRotations._0deg);

			// Resizing comes after the optional rotation reset so the picture matches the current
			// rotation before the groups are initialized.
			_ResizeMainPicture();
			InitMainScreenGroup();
			InitEmergencyScreenGroup();

			// Both orientations are loaded, passing true where the menu handlers pass false; the
			// path is cleared last so the result has no file.
			LoadDefaultProject(Properties.Settings.Default.Resolution, StandardRotations._0deg, true);	// Load Default project (Portrait)
			LoadDefaultProject(Properties.Settings.Default.Resolution, StandardRotations._90deg, true);  // Load Default project (Landscape)
			m_ProjectFullPath = "";
		}

		#endregion
		#region GUI Utilities - wait cursor / controls enabled / can save current project

		public void _SetWaitCursor(bool waiting)
		{
			// ForceCursor makes the window cursor override those of child elements while waiting.
			ForceCursor = waiting;
			picImage.UseWaitCursor = waiting;
			if ( waiting )
				Cursor = Cursors.Wait;
			else
				Cursor = Cursors.Arrow;
			this.Refresh( );			// MainWindow
		}

		/// <summary>
		/// Returns false only when the document is modified and the user picks Cancel; Yes saves
		/// and then returns true, No discards changes.
		/// </summary>
		bool _CanReplaceCurrentProject()
		{
			if (m_bDocModified)
			{
				MessageBoxResult result = MessageBox.Show(Global.Strings( "ASKSAVE" ), Global.AppTitle, MessageBoxButton.YesNoCancel);
				if (result == MessageBoxResult.Yes)
				{
					btnSaveProject_Click(null, null);
				}
				else if(result == MessageBoxResult.Cancel)
				{
					return false;
				}
			}
			return true;
		}

		public void EnableAllControls(bool enable)
		{
			toolBarMain.IsEnabled = enable;
			mnuMain.IsEnabled = enable;

			// The selected tab stays enabled so it remains visible, while the other tabs and that
			// tab's own controls follow enable.
			if (tabMain.SelectedItem == tabMainEditor)
			{
				tabMainEditor.IsEnabled = true;
				tabFloorTable.IsEnabled = enable;
				tabImportExport.IsEnabled = enable;

				toolBarProps.IsEnabled = enable;
				tabParamsGroups.IsEnabled = enable;
			}
			else if (tabMain.SelectedItem == tabFloorTable)
			{
				tabMainEditor.IsEnabled = enable;
				tabFloorTable.IsEnabled = true;
				tabImportExport.IsEnabled = enable;

				spinFirstFloor.IsEnabled = enable;
				gridFloorTable.IsEnabled = enable;
				gridServiceMessages.IsEnabled = enable;
			}
			else if (tabMain.SelectedItem == tabImportExport)
			{
				tabMainEditor.IsEnabled = enable;
				tabFloorTable.IsEnabled = enable;
				tabImportExport.IsEnabled = true;

				cboDrives.IsEnabled = enable;
				cboExpProjNum.IsEnabled = enable;
				btnExport.IsEnabled = enable;
				btnBrowse.IsEnabled = enable;
				btnImport.IsEnabled = enable;
			}
            else
                tabMain.IsEnabled = enable;

            // Force Pro # setting to zero in case of TFT28P
            if (Properties.Settings.Default.Resolution == "TFT28P")
            {
                cboExpProjNum.SelectedIndex = 0;
                cboExpProjNum.IsEnabled = false;
            }
		}

		#endregion
	}
}
