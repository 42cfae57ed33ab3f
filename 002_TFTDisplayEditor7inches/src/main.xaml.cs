using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;

using LordaLia.Wpf.Controls;

using Forms = System.Windows.Forms;
using Wtk = Microsoft.Windows.Controls;
using Xtk = Xceed.Wpf.Toolkit;

namespace TFTDisplayEditor_7_inches
{
    /// <summary>
    /// Main window of the aplication
    /// </summary>
    public partial class MainWindow : Window
    {
        #region Layout

        /// <summary>
        /// All fields in this region stay null until InitializeLayout runs, so it must run before
        /// any handler or other code touches them.
        /// </summary>
        private Grid LayoutRoot;

        private Menu mnuMain;
        private MenuItem mnuItemFile;
        private MenuItem mnuItemFileNewProject;
        private MenuItem mnuItemFileOpenProject;
        private MenuItem mnuItemFileSaveProject;
        private MenuItem mnuItemFileSaveProjectAs;
        private MenuItem mnuItemFileExit;
        private MenuItem mnuItemOptions;
        private MenuItem mnuItemOptionsLanguage;
        private MenuItem mnuItemOptionsConsolleFont;
        private MenuItem mnuItemOptionsViewHiddenProps;
        private MenuItem mnuItemOptionsResolution;
        private MenuItem mnuItemOptionsResolution28;
        private MenuItem mnuItemOptionsResolution43;
        private MenuItem mnuItemOptionsResolution7;

        private ToolBar toolBarMain;
        private Button btnNewProject;
        private Button btnOpenProject;
        private Button btnSaveProject;
        private Button btnUndo;
        private Button btnRedo;
        private Xtk.DropDownButton btnChangeDisplayRotation;
        private Image imgChangeDisplayRotation;
        private TextBlock txbChangeDisplayRotation;
        private MenuItem btnRotate0Deg;
        private Image imgDeg0Style0;
        private MenuItem btnRotate90Deg;
        private Image imgDeg90Style0;
        private MenuItem btnRotate180Deg;
        private Image imgDeg180Style0;
        private MenuItem btnRotate270Deg;
        private Image imgDeg270Style0;
        private ToggleButton btnToggleEnableRulers;
        private Xtk.DropDownButton btnChooseVoicerLangColumns;
        private TextBlock txbChooseVoicerLangColumns;
        private MenuItem btnToggleVoicerEn;
        private MenuItem btnToggleVoicerIt;
        private MenuItem btnToggleVoicerFr;
        private MenuItem btnToggleVoicerDe;
        private MenuItem btnToggleVoicerRu;
        private MenuItem btnToggleVoicerEs;
        private MenuItem btnToggleVoicerPt;
        private MenuItem btnToggleVoicerCz;
        private Button btnStartAnimation;
        private Button btnStopAnimation;
        private Button btnStartPlayList;
        private Button btnStopPlayList;
        private Button btnStartAudio;
        private Button btnStopAudio;

        private TabControl tabMain;
        private TabItem tabMainEditor;
        private Grid tabMainEditorLayoutGrid;
        private ScrollableWindowsFormsHost picImageHost;
        private Forms.PictureBox picImage;
        private Forms.ContextMenu mnuPictureContext;
        private Forms.MenuItem mnuItemPicCtxUsed;
        private Forms.MenuItem mnuItemPicCtxDateStyle;
        private Forms.MenuItem mnuItemPicCtxDateUseAsaxFmt;
        private Forms.MenuItem mnuItemPicCtxFont;
        private Forms.MenuItem mnuItemPicCtxFontColor;
        private Forms.MenuItem mnuItemPicCtxTextGradient;
        private Forms.MenuItem mnuItemPicCtxTextShadow;
        private Forms.MenuItem mnuItemPicCtxTextScrolling;
        private Forms.MenuItem mnuItemPicCtxTextAlignment;
        private Forms.MenuItem mnuItemPicCtxEnableAltText;
        private Forms.MenuItem mnuItemPicCtxPreviewText;
        private Forms.MenuItem mnuItemPicCtxAltPreviewText;
        private Forms.MenuItem mnuItemPicCtxImageAnimationMode;
        private Forms.MenuItem mnuItemPicCtxImageAnimationSpeed;
        private Forms.MenuItem mnuItemPicCtxFramesUp;
        private Forms.MenuItem mnuItemPicCtxFramesDown;
        private Forms.MenuItem mnuItemPicCtxStaticImages;
        private Forms.MenuItem mnuItemPicCtxBackColor;
        private Forms.MenuItem mnuItemPicCtxSeparator1;
        private Forms.MenuItem mnuItemPicCtxAnalogClockStyle;
        private Forms.MenuItem mnuItemPicCtxAnalogClockFormat;
        private Forms.MenuItem mnuItemPicCtxVideoFormat;
        private Forms.MenuItem mnuItemPicCtxMultimediaFiles;
        private Forms.MenuItem mnuItemPicCtxSendBackward;
        private GridSplitter gridSplitterMain;

        private WrapPanel toolBarProps;
        private Xtk.DropDownButton btnAddRect;
        private MenuItem btnAddNewAnimationRect;
        private MenuItem btnAddNewImageRect;
        private MenuItem btnAddNewTextRect;
        private MenuItem mnuRestoreHiddenStates;
        private Button btnRemoveRect;
        private Button btnRenameRect;
        private Button btnMoveFieldUp;
        private Button btnMoveFieldDown;
        private Button btnResetValue;
        private Button btnAlignObjectLeft;
        private Button btnAlignObjectCenter;
        private Button btnAlignObjectRight;
        private Xtk.DropDownButton btnCopyFieldPropertiesFrom;
        private ToggleButton btnLockRectAutoSize;
        private ToggleButton btnLockImageAutoSize;
        private Button btnCollapseAll;

        private TabControl tabParamsGroups;
        private TabItem tabGroupMainScreen;
        private ParametersGroup groupMainScreen;
        private TabItem tabGroupEmergencyScreen;
        private ParametersGroup groupEmergencyScreen;

        private TabItem tabFloorTable;
        private Grid tabFloorTableLayoutGrid;
        private GroupBox groupBoxFloorTable;
        private Grid tabFloorTableGrid;
        private Grid gridFloorTableColumnHeaders;
        private TextBlock txbFloorTableMessageHeader;
        private GridSplitter gsFloorDescColumn;
        private TextBlock txbFloorTableImageHeader;
        private GridSplitter gsFloorImageIndexColumn;
        private TextBlock txbFloorTableDescriptionHeader;
        private GridSplitter gsFirstFloor;
        private TextBlock txbFloorTableSynthLang0;
        private GridSplitter gsSynthMsg0;
        private TextBlock txbFloorTableSynthLang1;
        private GridSplitter gsSynthMsg1;
        private TextBlock txbFloorTableSynthLang2;
        private GridSplitter gsSynthMsg2;
        private TextBlock txbFloorTableSynthLang3;
        private GridSplitter gsSynthMsg3;
        private TextBlock txbFloorTableSynthLang4;
        private GridSplitter gsSynthMsg4;
        private TextBlock txbFloorTableSynthLang5;
        private GridSplitter gsSynthMsg5;
        private TextBlock txbFloorTableSynthLang6;
        private GridSplitter gsSynthMsg6;
        private TextBlock txbFloorTableSynthLang7;
        private GridSplitter gsSynthMsg7;
        private StackPanel spFirstFloor;
        private TextBlock txbFirstFloor;
        private Xtk.ButtonSpinner spinFirstFloor;
        private ScrollViewer scrollGridFloorTable;
        private Wtk.DataGrid gridFloorTable;
        private Wtk.DataGridTemplateColumn gridFloorMessageColumn;
        private Wtk.DataGridTemplateColumn gridFloorImageIndex;
        private Wtk.DataGridTemplateColumn gridFloorDescription;
        private Wtk.DataGridTemplateColumn gridFloorSynthWav0;
        private Wtk.DataGridTemplateColumn gridFloorSynthWav1;
        private Wtk.DataGridTemplateColumn gridFloorSynthWav2;
        private Wtk.DataGridTemplateColumn gridFloorSynthWav3;
        private Wtk.DataGridTemplateColumn gridFloorSynthWav4;
        private Wtk.DataGridTemplateColumn gridFloorSynthWav5;
        private Wtk.DataGridTemplateColumn gridFloorSynthWav6;
        private Wtk.DataGridTemplateColumn gridFloorSynthWav7;
        private GridSplitter gsFloorTableServicesSplitter;

        private GroupBox groupBoxServiceMessages;
        private Grid tabFloorTableServiceMessagesGrid;
        private Grid gridServiceMessagesColumnHeaders;
        private TextBlock txbServMsgDescHeader;
        private GridSplitter gsServMsgDescColumn;
        private TextBlock txbServMsgSynthLang0;
        private GridSplitter gsSynthServMsg0;
        private TextBlock txbServMsgSynthLang1;
        private GridSplitter gsSynthServMsg1;
        private TextBlock txbServMsgSynthLang2;
        private GridSplitter gsSynthServMsg2;
        private TextBlock txbServMsgSynthLang3;
        private GridSplitter gsSynthServMsg3;
        private TextBlock txbServMsgSynthLang4;
        private GridSplitter gsSynthServMsg4;
        private TextBlock txbServMsgSynthLang5;
        private GridSplitter gsSynthServMsg5;
        private TextBlock txbServMsgSynthLang6;
        private GridSplitter gsSynthServMsg6;
        private TextBlock txbServMsgSynthLang7;
        private GridSplitter gsSynthServMsg7;
        private ScrollViewer scrollGridServiceMessages;
        private Wtk.DataGrid gridServiceMessages;
        private Wtk.DataGridTemplateColumn gridServiceMessagesDescColumn;
        private Wtk.DataGridTemplateColumn gridServiceSynthWav0;
        private Wtk.DataGridTemplateColumn gridServiceSynthWav1;
        private Wtk.DataGridTemplateColumn gridServiceSynthWav2;
        private Wtk.DataGridTemplateColumn gridServiceSynthWav3;
        private Wtk.DataGridTemplateColumn gridServiceSynthWav4;
        private Wtk.DataGridTemplateColumn gridServiceSynthWav5;
        private Wtk.DataGridTemplateColumn gridServiceSynthWav6;
        private Wtk.DataGridTemplateColumn gridServiceSynthWav7;

        private TabItem tabImportExport;
        private Grid tabExportProjectLayoutGrid;
        private TextBox txtExportInfo;
        private ComboBox cboDrives;
        private Button btnBrowse;
        private TextBlock lblExpProjNum;
        private ComboBox cboExpProjNum;
        private Button btnExport;
        private Button btnImport;

        private StatusBar statusBarMain;
        private TextBlock statusLabel;
        private ProgressBar statusProgressBar;

        #endregion Layout

        #region Private Methods

        /// <summary>
        /// Creates the named elements of the window and hooks up their event handlers
        /// </summary>
        private void InitializeLayout()
        {
            // Window
            this.Loaded += Window_Loaded;
            // Activated fires every time the window regains focus, not just once, so its handler
            // may run many times in a session.
            this.Activated += Window_Activated;
            this.LocationChanged += Window_LocationChanged;
            this.SizeChanged += Window_SizeChanged;
            // LayoutUpdated is raised after every layout pass anywhere in the window, so this
            // handler runs very often and should stay cheap.
            this.LayoutUpdated += Window_LayoutUpdated;
            // Closing can be cancelled by its handler, which is what lets the window refuse to
            // close.
            this.Closing += Window_Closing;
            this.KeyDown += Window_KeyDown;

            LayoutRoot = new Grid();

            // Main menu
            mnuMain = new Menu();
            mnuItemFile = new MenuItem();
            mnuItemFileNewProject = new MenuItem();
            // The menu item and the toolbar button share one handler, so a change to
            // btnNewProject_Click affects both entry points. The same holds for the Open and Save
            // items below.
            mnuItemFileNewProject.Click += btnNewProject_Click;
            mnuItemFileOpenProject = new MenuItem();
            mnuItemFileOpenProject.Click += btnOpenProject_Click;
            mnuItemFileSaveProject = new MenuItem();
            mnuItemFileSaveProject.Click += btnSaveProject_Click;
            mnuItemFileSaveProjectAs = new MenuItem();
            mnuItemFileSaveProjectAs.Click += btnSaveProjectAs_Click;
            mnuItemFileExit = new MenuItem();
            mnuItemFileExit.Click += mnuItemFileExit_Click;
            mnuItemOptions = new MenuItem();
            mnuItemOptionsLanguage = new MenuItem();
            mnuItemOptionsLanguage.Click += btnChangeLanguage_Click;
            mnuItemOptionsConsolleFont = new MenuItem();
            mnuItemOptionsConsolleFont.Click += btnChangeConsolleFont_Click;
            mnuItemOptionsViewHiddenProps = new MenuItem();
            mnuItemOptionsViewHiddenProps.Click += btnToggleViewHiddenProps_Click;
            mnuItemOptionsResolution = new MenuItem();
            mnuItemOptionsResolution28 = new MenuItem();
            mnuItemOptionsResolution28.Click += mnuItemOptionsResolution28_Click;
            mnuItemOptionsResolution43 = new MenuItem();
            mnuItemOptionsResolution43.Click += mnuItemOptionsResolution43_Click;
            mnuItemOptionsResolution7 = new MenuItem();
            mnuItemOptionsResolution7.Click += mnuItemOptionsResolution7_Click;

            // Items appear in the menu in the order they are added here, so reordering these calls
            // reorders the File menu.
            mnuItemFile.Items.Add(mnuItemFileNewProject);
            mnuItemFile.Items.Add(mnuItemFileOpenProject);
            mnuItemFile.Items.Add(mnuItemFileSaveProject);
            mnuItemFile.Items.Add(mnuItemFileSaveProjectAs);
            mnuItemFile.Items.Add(mnuItemFileExit);
            // The resolution items are nested under Resolution before Resolution joins Options,
            // making them a submenu.
            mnuItemOptionsResolution.Items.Add(mnuItemOptionsResolution28);
            mnuItemOptionsResolution.Items.Add(mnuItemOptionsResolution43);
            mnuItemOptionsResolution.Items.Add(mnuItemOptionsResolution7);
            mnuItemOptions.Items.Add(mnuItemOptionsLanguage);
            mnuItemOptions.Items.Add(mnuItemOptionsConsolleFont);
            mnuItemOptions.Items.Add(mnuItemOptionsViewHiddenProps);
            mnuItemOptions.Items.Add(mnuItemOptionsResolution);
            mnuMain.Items.Add(mnuItemFile);
            mnuMain.Items.Add(mnuItemOptions);

            // Main toolbar
            toolBarMain = new ToolBar();
            btnNewProject = new Button();
            btnNewProject.Click += btnNewProject_Click;
            btnOpenProject = new Button();
            btnOpenProject.Click += btnOpenProject_Click;
            btnSaveProject = new Button();
            btnSaveProject.Click += btnSaveProject_Click;
            btnUndo = new Button();
            btnUndo.Click += btnUndo_Click;
            btnRedo = new Button();
            btnRedo.Click += btnRedo_Click;
            btnChangeDisplayRotation = new Xtk.DropDownButton();
            imgChangeDisplayRotation = new Image();
            txbChangeDisplayRotation = new TextBlock();
            btnRotate0Deg = new MenuItem();
            btnRotate0Deg.Click += btnRotate0Deg_Click;
            imgDeg0Style0 = new Image();
            btnRotate90Deg = new MenuItem();
            btnRotate90Deg.Click += btnRotate90Deg_Click;
            imgDeg90Style0 = new Image();
            btnRotate180Deg = new MenuItem();
            btnRotate180Deg.Click += btnRotate180Deg_Click;
            imgDeg180Style0 = new Image();
            btnRotate270Deg = new MenuItem();
            btnRotate270Deg.Click += btnRotate270Deg_Click;
            imgDeg270Style0 = new Image();
            btnToggleEnableRulers = new ToggleButton();
            // Checked and Unchecked are separate events with separate handlers. Both also fire
            // when IsChecked is set from code, not only on a user click.
            btnToggleEnableRulers.Checked += btnToggleEnableRulers_Checked;
            btnToggleEnableRulers.Unchecked += btnToggleEnableRulers_Unchecked;
            btnChooseVoicerLangColumns = new Xtk.DropDownButton();
            txbChooseVoicerLangColumns = new TextBlock();
            // There are eight language toggles. Their count matches the eight synth columns, 0 to
            // 7, in both the floor table and the service message grid.
            btnToggleVoicerEn = new MenuItem();
            btnToggleVoicerEn.Click += btnToggleVoicerEn_Click;
            btnToggleVoicerIt = new MenuItem();
            btnToggleVoicerIt.Click += btnToggleVoicerIt_Click;
            btnToggleVoicerFr = new MenuItem();
            btnToggleVoicerFr.Click += btnToggleVoicerFr_Click;
            btnToggleVoicerDe = new MenuItem();
            btnToggleVoicerDe.Click += btnToggleVoicerDe_Click;
            btnToggleVoicerRu = new MenuItem();
            btnToggleVoicerRu.Click += btnToggleVoicerRu_Click;
            btnToggleVoicerEs = new MenuItem();
            btnToggleVoicerEs.Click += btnToggleVoicerEs_Click;
            btnToggleVoicerPt = new MenuItem();
            btnToggleVoicerPt.Click += btnToggleVoicerPt_Click;
            btnToggleVoicerCz = new MenuItem();
            btnToggleVoicerCz.Click += btnToggleVoicerCz_Click;
            btnStartAnimation = new Button();
            btnStartAnimation.Click += btnStartAnimation_Click;
            btnStopAnimation = new Button();
            btnStopAnimation.Click += btnStopAnimation_Click;
            btnStartPlayList = new Button();
            btnStartPlayList.Click += btnStartPlayList_Click;
            btnStopPlayList = new Button();
            btnStopPlayList.Click += btnStopPlayList_Click;
            btnStartAudio = new Button();
            btnStartAudio.Click += btnStartAudio_Click;
            btnStopAudio = new Button();
            btnStopAudio.Click += btnStopAudio_Click;

            // Main tabs and editor
            tabMain = new TabControl();
            tabMain.SelectionChanged += tabMain_SelectionChanged;
            tabMain.MouseLeftButtonUp += tabMain_MouseLeftButtonUp;
            tabMainEditor = new TabItem();
            tabMainEditor.KeyDown += tabMainEditor_KeyDown;
            tabMainEditor.KeyUp += tabMainEditor_KeyUp;
            tabMainEditorLayoutGrid = new Grid();

            // The picture surface is a Windows Forms PictureBox hosted inside WPF. The handlers
            // below are Windows Forms events with Windows Forms argument types, not WPF routed
            // events.
            picImageHost = new ScrollableWindowsFormsHost();
            picImage = new Forms.PictureBox();
            // Click and DoubleClick are both hooked. A double click on a Windows Forms control
            // raises Click first, so picImage_Click also runs on every double click.
            picImage.Click += picImage_Click;
            picImage.DoubleClick += picImage_DoubleClick;
            picImage.MouseDown += picImage_MouseDown;
            picImage.MouseUp += picImage_MouseUp;
            picImage.MouseMove += picImage_MouseMove;
            picImage.MouseEnter += picImage_MouseEnter;
            picImage.MouseLeave += picImage_MouseLeave;
            // Paint runs on every redraw of the picture box, so anything drawn on the editor
            // surface is redrawn there each time.
            picImage.Paint += picImage_Paint;
            // Assigning Child is what places the PictureBox into the WPF host. Without this line
            // the picture box would not appear.
            picImageHost.Child = picImage;

            // Picture context menu
            mnuPictureContext = new Forms.ContextMenu();
            // The context menu is a Windows Forms ContextMenu. Popup fires just before it opens,
            // which is the point where its items can be adjusted to the current field.
            mnuPictureContext.Popup += mnuPictureContext_Popup;
            mnuPictureContext.Collapse += mnuPictureContext_Collapse;
            mnuItemPicCtxUsed = new Forms.MenuItem();
            mnuItemPicCtxUsed.Click += mnuItemPicCtxUsed_Click;
            mnuItemPicCtxDateStyle = new Forms.MenuItem();
            mnuItemPicCtxDateUseAsaxFmt = new Forms.MenuItem();
            mnuItemPicCtxFont = new Forms.MenuItem();
            mnuItemPicCtxFont.Click += mnuItemPicCtxFont_Click;
            mnuItemPicCtxFontColor = new Forms.MenuItem();
            mnuItemPicCtxFontColor.Click += mnuItemPicCtxFontColor_Click;
            mnuItemPicCtxTextGradient = new Forms.MenuItem();
            mnuItemPicCtxTextShadow = new Forms.MenuItem();
            mnuItemPicCtxTextScrolling = new Forms.MenuItem();
            mnuItemPicCtxTextAlignment = new Forms.MenuItem();
            mnuItemPicCtxEnableAltText = new Forms.MenuItem();
            mnuItemPicCtxPreviewText = new Forms.MenuItem();
            mnuItemPicCtxPreviewText.Click += mnuItemPicCtxPreviewText_Click;
            mnuItemPicCtxAltPreviewText = new Forms.MenuItem();
            mnuItemPicCtxAltPreviewText.Click += mnuItemPicCtxAltPreviewText_Click;
            mnuItemPicCtxImageAnimationMode = new Forms.MenuItem();
            mnuItemPicCtxImageAnimationSpeed = new Forms.MenuItem();
            mnuItemPicCtxImageAnimationSpeed.Click += mnuItemPicCtxImageAnimationSpeed_Click;
            mnuItemPicCtxFramesUp = new Forms.MenuItem();
            mnuItemPicCtxFramesDown = new Forms.MenuItem();
            mnuItemPicCtxStaticImages = new Forms.MenuItem();
            mnuItemPicCtxStaticImages.Click += mnuItemPicCtxStaticImages_Click;
            mnuItemPicCtxBackColor = new Forms.MenuItem();
            mnuItemPicCtxBackColor.Click += mnuItemPicCtxBackColor_Click;
            mnuItemPicCtxSeparator1 = new Forms.MenuItem();
            mnuItemPicCtxAnalogClockStyle = new Forms.MenuItem();
            mnuItemPicCtxAnalogClockStyle.Click += mnuItemPicCtxAnalogClockStyle_Click;
            mnuItemPicCtxAnalogClockFormat = new Forms.MenuItem();
            mnuItemPicCtxVideoFormat = new Forms.MenuItem();
            mnuItemPicCtxMultimediaFiles = new Forms.MenuItem();
            mnuItemPicCtxMultimediaFiles.Click += mnuItemPicCtxMultimediaFiles_Click;
            mnuItemPicCtxSendBackward = new Forms.MenuItem();
            mnuItemPicCtxSendBackward.Click += mnuItemPicCtxSendBackward_Click;

            gridSplitterMain = new GridSplitter();
            // IsMouseCapturedChanged flips to true when the user starts dragging the splitter and
            // back to false when the drag ends. That lets the handler react to the end of a
            // resize.
            gridSplitterMain.IsMouseCapturedChanged += gridSplitterMain_IsMouseCapturedChanged;
            // A splitter's LayoutUpdated is not limited to that splitter. It fires after any
            // layout pass in the window, like the window-level handler.
            gridSplitterMain.LayoutUpdated += gridSplitterMain_LayoutUpdated;

            // Properties toolbar
            toolBarProps = new WrapPanel();
            btnAddRect = new Xtk.DropDownButton();
            btnAddNewAnimationRect = new MenuItem();
            btnAddNewAnimationRect.Click += btnAddNewAnimationRect_Click;
            btnAddNewImageRect = new MenuItem();
            btnAddNewImageRect.Click += btnAddNewImageRect_Click;
            btnAddNewTextRect = new MenuItem();
            btnAddNewTextRect.Click += btnAddNewTextRect_Click;
            mnuRestoreHiddenStates = new MenuItem();
            btnRemoveRect = new Button();
            btnRemoveRect.Click += btnRemoveRect_Click;
            btnRenameRect = new Button();
            btnRenameRect.Click += btnRenameRect_Click;
            btnMoveFieldUp = new Button();
            btnMoveFieldUp.Click += btnMoveFieldUp_Click;
            btnMoveFieldDown = new Button();
            btnMoveFieldDown.Click += btnMoveFieldDown_Click;
            btnResetValue = new Button();
            btnResetValue.Click += btnResetValue_Click;
            btnAlignObjectLeft = new Button();
            btnAlignObjectLeft.Click += btnAlignObjectLeft_Click;
            btnAlignObjectCenter = new Button();
            btnAlignObjectCenter.Click += btnAlignObjectCenter_Click;
            btnAlignObjectRight = new Button();
            btnAlignObjectRight.Click += btnAlignObjectRight_Click;
            btnCopyFieldPropertiesFrom = new Xtk.DropDownButton();
            btnCopyFieldPropertiesFrom.Opened += btnCopyFieldPropertiesFrom_Opened;
            btnLockRectAutoSize = new ToggleButton();
            btnLockRectAutoSize.Checked += btnLockRectAutoSize_Checked;
            btnLockRectAutoSize.Unchecked += btnLockRectAutoSize_Unchecked;
            btnLockImageAutoSize = new ToggleButton();
            btnLockImageAutoSize.Checked += btnLockImageAutoSize_Checked;
            btnLockImageAutoSize.Unchecked += btnLockImageAutoSize_Unchecked;
            btnCollapseAll = new Button();
            btnCollapseAll.Click += btnCollapseAll_Click;

            // Parameter groups
            tabParamsGroups = new TabControl();
            tabParamsGroups.SelectionChanged += tabParamsGroups_SelectionChanged;
            tabGroupMainScreen = new TabItem();
            groupMainScreen = new ParametersGroup();
            tabGroupEmergencyScreen = new TabItem();
            // GotFocus is a routed event that bubbles. This handler also runs when a child inside
            // the tab receives focus.
            tabGroupEmergencyScreen.GotFocus += tabGroupEmergencyScreen_GotFocus;
            groupEmergencyScreen = new ParametersGroup();

            // Floor table
            tabFloorTable = new TabItem();
            tabFloorTable.GotFocus += tabFloorTable_GotFocus;
            tabFloorTableLayoutGrid = new Grid();
            groupBoxFloorTable = new GroupBox();
            tabFloorTableGrid = new Grid();
            gridFloorTableColumnHeaders = new Grid();
            txbFloorTableMessageHeader = new TextBlock();
            gsFloorDescColumn = new GridSplitter();
            // Every floor-table splitter shares one LayoutUpdated handler. The handler cannot tell
            // which splitter moved from the event alone.
            gsFloorDescColumn.LayoutUpdated += gsFloorTableGridSplitter_LayoutUpdated;
            txbFloorTableImageHeader = new TextBlock();
            gsFloorImageIndexColumn = new GridSplitter();
            gsFloorImageIndexColumn.LayoutUpdated += gsFloorTableGridSplitter_LayoutUpdated;
            txbFloorTableDescriptionHeader = new TextBlock();
            gsFirstFloor = new GridSplitter();
            gsFirstFloor.LayoutUpdated += gsFloorTableGridSplitter_LayoutUpdated;
            txbFloorTableSynthLang0 = new TextBlock();
            gsSynthMsg0 = new GridSplitter();
            gsSynthMsg0.LayoutUpdated += gsFloorTableGridSplitter_LayoutUpdated;
            txbFloorTableSynthLang1 = new TextBlock();
            gsSynthMsg1 = new GridSplitter();
            gsSynthMsg1.LayoutUpdated += gsFloorTableGridSplitter_LayoutUpdated;
            txbFloorTableSynthLang2 = new TextBlock();
            gsSynthMsg2 = new GridSplitter();
            gsSynthMsg2.LayoutUpdated += gsFloorTableGridSplitter_LayoutUpdated;
            txbFloorTableSynthLang3 = new TextBlock();
            gsSynthMsg3 = new GridSplitter();
            gsSynthMsg3.LayoutUpdated += gsFloorTableGridSplitter_LayoutUpdated;
            txbFloorTableSynthLang4 = new TextBlock();
            gsSynthMsg4 = new GridSplitter();
            gsSynthMsg4.LayoutUpdated += gsFloorTableGridSplitter_LayoutUpdated;
            txbFloorTableSynthLang5 = new TextBlock();
            gsSynthMsg5 = new GridSplitter();
            gsSynthMsg5.LayoutUpdated += gsFloorTableGridSplitter_LayoutUpdated;
            txbFloorTableSynthLang6 = new TextBlock();
            gsSynthMsg6 = new GridSplitter();
            gsSynthMsg6.LayoutUpdated += gsFloorTableGridSplitter_LayoutUpdated;
            txbFloorTableSynthLang7 = new TextBlock();
            gsSynthMsg7 = new GridSplitter();
            gsSynthMsg7.LayoutUpdated += gsFloorTableGridSplitter_LayoutUpdated;
            spFirstFloor = new StackPanel();
            txbFirstFloor = new TextBlock();
            spinFirstFloor = new Xtk.ButtonSpinner();
            // ButtonSpinner does not hold a value itself. Spin only reports the direction, and the
            // handler must change the first-floor number.
            spinFirstFloor.Spin += spinFirstFloor_Spin;
            scrollGridFloorTable = new ScrollViewer();

            gridFloorTable = new Wtk.DataGrid();
            gridFloorTable.CurrentCellChanged += gridFloorTable_CurrentCellChanged;
            gridFloorTable.RowEditEnding += gridFloorTable_RowEditEnding;
            gridFloorTable.BeginningEdit += gridFloorTable_BeginningEdit;
            gridFloorTable.CellEditEnding += gridFloorTable_CellEditEnding;
            gridFloorTable.LoadingRow += gridFloorTable_LoadingRow;
            gridFloorTable.RowDetailsVisibilityChanged += gridFloorTable_RowDetailsVisibilityChanged;
            gridFloorTable.SelectionChanged += gridFloorTable_SelectionChanged;
            gridFloorTable.MouseMove += gridFloorTable_MouseMove;
            // PreviewKeyDown tunnels from the window downward. It runs before the grid's own key
            // handling, so it can intercept keys such as Enter or Delete before the DataGrid acts
            // on them.
            gridFloorTable.PreviewKeyDown += gridFloorTable_PreviewKeyDown;
            gridFloorTable.SelectedCellsChanged += gridFloorTable_SelectedCellsChanged;
            gridFloorTable.MouseEnter += gridFloorTable_MouseEnter;
            gridFloorTable.MouseLeftButtonUp += gridFloorTable_MouseLeftButtonUp;
            gridFloorTable.MouseDoubleClick += gridFloorTable_MouseDoubleClick;
            // PreviewMouseWheel runs before the DataGrid's inner scroll viewer handles the wheel.
            // This lets the handler redirect scrolling, for example to the outer
            // scrollGridFloorTable.
            gridFloorTable.PreviewMouseWheel += gridFloorTable_PreviewMouseWheel;

            gridFloorMessageColumn = new Wtk.DataGridTemplateColumn();
            gridFloorImageIndex = new Wtk.DataGridTemplateColumn();
            gridFloorDescription = new Wtk.DataGridTemplateColumn();
            gridFloorSynthWav0 = new Wtk.DataGridTemplateColumn();
            gridFloorSynthWav1 = new Wtk.DataGridTemplateColumn();
            gridFloorSynthWav2 = new Wtk.DataGridTemplateColumn();
            gridFloorSynthWav3 = new Wtk.DataGridTemplateColumn();
            gridFloorSynthWav4 = new Wtk.DataGridTemplateColumn();
            gridFloorSynthWav5 = new Wtk.DataGridTemplateColumn();
            gridFloorSynthWav6 = new Wtk.DataGridTemplateColumn();
            gridFloorSynthWav7 = new Wtk.DataGridTemplateColumn();
            // Columns are indexed in the order they are added: 0 is message, 1 is image index, 2
            // is description, and 3 to 10 are synth columns 0 to 7. Any code that addresses
            // columns by index depends on this order.
            gridFloorTable.Columns.Add(gridFloorMessageColumn);
            gridFloorTable.Columns.Add(gridFloorImageIndex);
            gridFloorTable.Columns.Add(gridFloorDescription);
            // Synth column N lines up with header txbFloorTableSynthLangN and splitter
            // gsSynthMsgN. Adding or removing one must be done for all three together.
            gridFloorTable.Columns.Add(gridFloorSynthWav0);
            gridFloorTable.Columns.Add(gridFloorSynthWav1);
            gridFloorTable.Columns.Add(gridFloorSynthWav2);
            gridFloorTable.Columns.Add(gridFloorSynthWav3);
            gridFloorTable.Columns.Add(gridFloorSynthWav4);
            gridFloorTable.Columns.Add(gridFloorSynthWav5);
            gridFloorTable.Columns.Add(gridFloorSynthWav6);
            gridFloorTable.Columns.Add(gridFloorSynthWav7);

            gsFloorTableServicesSplitter = new GridSplitter();
            // This splitter sits between the floor table and the service messages group. It has
            // its own handler, separate from the column splitters.
            gsFloorTableServicesSplitter.LayoutUpdated += gsFloorTableServicesSplitter_LayoutUpdated;

            // Service messages
            groupBoxServiceMessages = new GroupBox();
            tabFloorTableServiceMessagesGrid = new Grid();
            gridServiceMessagesColumnHeaders = new Grid();
            txbServMsgDescHeader = new TextBlock();
            gsServMsgDescColumn = new GridSplitter();
            // The service message splitters share one handler, separate from the floor table's, so
            // the two grids' column widths are handled independently.
            gsServMsgDescColumn.LayoutUpdated += gsServiceMessages_LayoutUpdated;
            txbServMsgSynthLang0 = new TextBlock();
            gsSynthServMsg0 = new GridSplitter();
            gsSynthServMsg0.LayoutUpdated += gsServiceMessages_LayoutUpdated;
            txbServMsgSynthLang1 = new TextBlock();
            gsSynthServMsg1 = new GridSplitter();
            gsSynthServMsg1.LayoutUpdated += gsServiceMessages_LayoutUpdated;
            txbServMsgSynthLang2 = new TextBlock();
            gsSynthServMsg2 = new GridSplitter();
            gsSynthServMsg2.LayoutUpdated += gsServiceMessages_LayoutUpdated;
            txbServMsgSynthLang3 = new TextBlock();
            gsSynthServMsg3 = new GridSplitter();
            gsSynthServMsg3.LayoutUpdated += gsServiceMessages_LayoutUpdated;
            txbServMsgSynthLang4 = new TextBlock();
            gsSynthServMsg4 = new GridSplitter();
            gsSynthServMsg4.LayoutUpdated += gsServiceMessages_LayoutUpdated;
            txbServMsgSynthLang5 = new TextBlock();
            gsSynthServMsg5 = new GridSplitter();
            gsSynthServMsg5.LayoutUpdated += gsServiceMessages_LayoutUpdated;
            txbServMsgSynthLang6 = new TextBlock();
            gsSynthServMsg6 = new GridSplitter();
            gsSynthServMsg6.LayoutUpdated += gsServiceMessages_LayoutUpdated;
            txbServMsgSynthLang7 = new TextBlock();
            gsSynthServMsg7 = new GridSplitter();
            gsSynthServMsg7.LayoutUpdated += gsServiceMessages_LayoutUpdated;
            scrollGridServiceMessages = new ScrollViewer();

            gridServiceMessages = new Wtk.DataGrid();
            gridServiceMessages.CurrentCellChanged += gridServiceMessages_CurrentCellChanged;
            gridServiceMessages.BeginningEdit += gridServiceMessages_BeginningEdit;
            gridServiceMessages.LoadingRow += gridServiceMessages_LoadingRow;
            gridServiceMessages.MouseDoubleClick += gridServiceMessages_MouseDoubleClick;
            gridServiceMessages.PreviewMouseWheel += gridServiceMessages_PreviewMouseWheel;
            gridServiceMessages.GotFocus += gridServiceMessages_GotFocus;
            // Both PreviewKeyDown and KeyDown are hooked. The preview handler runs first, and if
            // it marks the event handled, KeyDown here will not run.
            gridServiceMessages.PreviewKeyDown += gridServiceMessages_PreviewKeyDown;
            gridServiceMessages.KeyDown += gridServiceMessages_KeyDown;

            gridServiceMessagesDescColumn = new Wtk.DataGridTemplateColumn();
            gridServiceSynthWav0 = new Wtk.DataGridTemplateColumn();
            gridServiceSynthWav1 = new Wtk.DataGridTemplateColumn();
            gridServiceSynthWav2 = new Wtk.DataGridTemplateColumn();
            gridServiceSynthWav3 = new Wtk.DataGridTemplateColumn();
            gridServiceSynthWav4 = new Wtk.DataGridTemplateColumn();
            gridServiceSynthWav5 = new Wtk.DataGridTemplateColumn();
            gridServiceSynthWav6 = new Wtk.DataGridTemplateColumn();
            gridServiceSynthWav7 = new Wtk.DataGridTemplateColumn();
            // In this grid, column 0 is the description and columns 1 to 8 are synth columns 0 to
            // 7. This is one column fewer before the synth columns than in the floor table, so the
            // same synth index maps to a different column index in each grid.
            gridServiceMessages.Columns.Add(gridServiceMessagesDescColumn);
            gridServiceMessages.Columns.Add(gridServiceSynthWav0);
            gridServiceMessages.Columns.Add(gridServiceSynthWav1);
            gridServiceMessages.Columns.Add(gridServiceSynthWav2);
            gridServiceMessages.Columns.Add(gridServiceSynthWav3);
            gridServiceMessages.Columns.Add(gridServiceSynthWav4);
            gridServiceMessages.Columns.Add(gridServiceSynthWav5);
            gridServiceMessages.Columns.Add(gridServiceSynthWav6);
            gridServiceMessages.Columns.Add(gridServiceSynthWav7);

            // Import / export
            tabImportExport = new TabItem();
            tabExportProjectLayoutGrid = new Grid();
            txtExportInfo = new TextBox();
            cboDrives = new ComboBox();
            // DropDownOpened is the point where the drive list can be refreshed, so drives
            // inserted after startup show up when the list opens.
            cboDrives.DropDownOpened += cboDrives_DropDownOpened;
            // Hooking PreviewMouseWheel on the drive combo lets the handler stop the wheel from
            // changing the selected drive while the user scrolls the page.
            cboDrives.PreviewMouseWheel += cboDrives_PreviewMouseWheel;
            cboDrives.KeyDown += cboDrives_KeyDown;
            cboDrives.SelectionChanged += cboDrives_SelectionChanged;
            btnBrowse = new Button();
            btnBrowse.Click += btnBrowse_Click;
            lblExpProjNum = new TextBlock();
            cboExpProjNum = new ComboBox();
            btnExport = new Button();
            btnExport.Click += btnExport_Click;
            btnImport = new Button();
            btnImport.Click += btnImport_Click;

            // Status bar
            statusBarMain = new StatusBar();
            statusLabel = new TextBlock();
            statusProgressBar = new ProgressBar();
            // The label is added before the progress bar, so it appears to its left in the status
            // bar.
            statusBarMain.Items.Add(statusLabel);
            statusBarMain.Items.Add(statusProgressBar);
        }

        #endregion
    }
}
