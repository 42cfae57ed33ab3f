/*
 * Builds the main window's whole interface in code. InitializeLayout first creates every named
 * control and hooks its handlers, then sets texts, sizes and icons, and finally places each
 * control into nested grids, panels, tab controls and drop-downs. The editor surface is a Windows
 * Forms PictureBox with a Windows Forms context menu inside a WPF host. The floor table and the
 * service messages are WPF DataGrids with their own headers hidden, and a separate grid of header
 * texts and splitters sits above each one. Small static helpers add grid rows, place children by
 * row and column, stack elements, lay out header columns, give both tables one look and build text
 * cell templates, while a private converter shows voice files by name. Handlers are attached
 * before any property is set, so a later assignment such as SelectedIndex can already raise them.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Media;
using System.Windows.Media.Imaging;

using LordaLia.Wpf.Controls;

using Forms = System.Windows.Forms;
using Wtk = System.Windows.Controls;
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

        /// <summary>
        /// The main menu is built from these items in InitializeLayout. File holds the project
        /// commands and Exit, and Options holds the language, console font and hidden properties
        /// items plus a nested resolution submenu.
        /// </summary>
        private Menu mnuMain;
        private MenuItem mnuItemFile;
        private MenuItem mnuItemFileNewProject;
        private MenuItem mnuItemFileOpenProject;
        private MenuItem mnuItemFileSaveProject;
        private MenuItem mnuItemFileSaveProjectAs;
        private MenuItem mnuItemFileExit;
        private MenuItem mnuItemOptions;
        private MenuItem mnuItemOptionsLanguage;
        /// <summary>
        /// This field is internal, unlike its neighbours, so other classes in the same assembly can
        /// reach the item directly. The same holds for every internal field in this region.
        /// </summary>
        internal MenuItem mnuItemOptionsConsolleFont;
        private MenuItem mnuItemOptionsViewHiddenProps;
        private MenuItem mnuItemOptionsResolution;
        /// <summary>
        /// The three resolution items are made checkable in InitializeLayout. WPF does not group
        /// checkable menu items, so checking one leaves the others as they were unless a handler
        /// changes them.
        /// </summary>
        internal MenuItem mnuItemOptionsResolution28;
        internal MenuItem mnuItemOptionsResolution43;
        internal MenuItem mnuItemOptionsResolution7;

        /// <summary>
        /// These are the main toolbar's parts: the project buttons, undo and redo, the rotation and
        /// voice-language drop-downs with their menu items, the rulers toggle, and three start and
        /// stop pairs for animation, playlist and audio.
        /// </summary>
        private ToolBar toolBarMain;
        private Button btnNewProject;
        private Button btnOpenProject;
        private Button btnSaveProject;
        private Button btnUndo;
        private Button btnRedo;
        /// <summary>
        /// An Xceed toolkit DropDownButton. Content is the face that is always shown, and
        /// DropDownContent is what opens below it when clicked.
        /// </summary>
        private Xtk.DropDownButton btnChangeDisplayRotation;
        private Image imgChangeDisplayRotation;
        private TextBlock txbChangeDisplayRotation;
        internal MenuItem btnRotate0Deg;
        /// <summary>
        /// Each rotation item owns a separate icon Image. A WPF element can have only one parent,
        /// so one Image cannot serve as the Icon of two items.
        /// </summary>
        private Image imgDeg0Style0;
        internal MenuItem btnRotate90Deg;
        private Image imgDeg90Style0;
        internal MenuItem btnRotate180Deg;
        private Image imgDeg180Style0;
        internal MenuItem btnRotate270Deg;
        private Image imgDeg270Style0;
        private ToggleButton btnToggleEnableRulers;
        private Xtk.DropDownButton btnChooseVoicerLangColumns;
        private TextBlock txbChooseVoicerLangColumns;
        /// <summary>
        /// The eight voice toggles. Toggle i takes its header from Global.Languages[i] in
        /// InitializeLayout, so a field's name and the language it shows agree only while that
        /// array keeps the same order.
        /// </summary>
        internal MenuItem btnToggleVoicerEn;
        internal MenuItem btnToggleVoicerIt;
        internal MenuItem btnToggleVoicerFr;
        internal MenuItem btnToggleVoicerDe;
        internal MenuItem btnToggleVoicerRu;
        internal MenuItem btnToggleVoicerEs;
        internal MenuItem btnToggleVoicerPt;
        internal MenuItem btnToggleVoicerCz;
        internal Button btnStartAnimation;
        private Button btnStopAnimation;
        internal Button btnStartPlayList;
        private Button btnStopPlayList;
        private Button btnStartAudio;
        private Button btnStopAudio;

        /// <summary>
        /// tabMain holds three pages in this order: the editor, the floor table and import/export.
        /// SelectedIndex 0 is therefore the editor.
        /// </summary>
        internal TabControl tabMain;
        internal TabItem tabMainEditor;
        internal Grid tabMainEditorLayoutGrid;
        /// <summary>
        /// Host for the Windows Forms picture box. picImage becomes its Child, and the host itself
        /// sits inside a WPF ScrollViewer in the editor grid's first column.
        /// </summary>
        private ScrollableWindowsFormsHost picImageHost;
        internal Forms.PictureBox picImage;
        /// <summary>
        /// A Windows Forms context menu. It is attached to picImage, not to any WPF element, so it
        /// opens on a right click on the picture surface.
        /// </summary>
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
        /// <summary>
        /// Sits in the editor grid's middle, Auto-width column, between the picture and the
        /// properties panel.
        /// </summary>
        private GridSplitter gridSplitterMain;

        /// <summary>
        /// A WrapPanel, not a ToolBar. When the properties column gets narrow, the buttons flow
        /// onto extra rows instead of moving into an overflow menu.
        /// </summary>
        private WrapPanel toolBarProps;
        internal Xtk.DropDownButton btnAddRect;
        private MenuItem btnAddNewAnimationRect;
        private MenuItem btnAddNewImageRect;
        private MenuItem btnAddNewTextRect;
        internal MenuItem mnuRestoreHiddenStates;
        internal Button btnRemoveRect;
        internal Button btnRenameRect;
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
        internal TabItem tabGroupMainScreen;
        /// <summary>
        /// Each screen, main and emergency, has its own ParametersGroup instance, shown as the
        /// content of that screen's tab.
        /// </summary>
        internal ParametersGroup groupMainScreen;
        internal TabItem tabGroupEmergencyScreen;
        internal ParametersGroup groupEmergencyScreen;

        /// <summary>
        /// These fields make up the floor table page: the floor table and service messages group
        /// boxes, their header grids of texts and splitters, the first-floor spinner, and the two
        /// DataGrids with their template columns.
        /// </summary>
        internal TabItem tabFloorTable;
        internal Grid tabFloorTableLayoutGrid;
        internal GroupBox groupBoxFloorTable;
        private Grid tabFloorTableGrid;
        private Grid gridFloorTableColumnHeaders;
        private TextBlock txbFloorTableMessageHeader;
        private GridSplitter gsFloorDescColumn;
        private TextBlock txbFloorTableImageHeader;
        private GridSplitter gsFloorImageIndexColumn;
        private TextBlock txbFloorTableDescriptionHeader;
        private GridSplitter gsFirstFloor;
        /// <summary>
        /// Header texts 0 to 7 and splitters 0 to 7 line up one to one with the synth columns
        /// gridFloorSynthWav0 to 7 of the DataGrid below.
        /// </summary>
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
        /// <summary>
        /// The first-floor label and spinner form the last column of the floor table's header grid.
        /// </summary>
        private StackPanel spFirstFloor;
        private TextBlock txbFirstFloor;
        private Xtk.ButtonSpinner spinFirstFloor;
        /// <summary>
        /// The floor DataGrid sits inside this ScrollViewer, and the viewer does the table's
        /// vertical scrolling.
        /// </summary>
        private ScrollViewer scrollGridFloorTable;
        internal Wtk.DataGrid gridFloorTable;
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
        internal GridSplitter gsFloorTableServicesSplitter;

        internal GroupBox groupBoxServiceMessages;
        private Grid tabFloorTableServiceMessagesGrid;
        private Grid gridServiceMessagesColumnHeaders;
        private TextBlock txbServMsgDescHeader;
        private GridSplitter gsServMsgDescColumn;
        /// <summary>
        /// The service message header texts and splitters mirror the floor table's synth headers
        /// one for one.
        /// </summary>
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

        /// <summary>
        /// These fields make up the import/export page: a drive list with a browse button, a
        /// project number chooser, export and import buttons, and a read-only text box for the log.
        /// </summary>
        private TabItem tabImportExport;
        private Grid tabExportProjectLayoutGrid;
        internal TextBox txtExportInfo;
        private ComboBox cboDrives;
        private Button btnBrowse;
        private TextBlock lblExpProjNum;
        internal ComboBox cboExpProjNum;
        private Button btnExport;
        private Button btnImport;

        /// <summary>
        /// statusLabel and statusProgressBar are internal, so other classes in the assembly can
        /// report status and progress through them.
        /// </summary>
        private StatusBar statusBarMain;
        internal TextBlock statusLabel;
        internal ProgressBar statusProgressBar;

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
            // Moves raise LocationChanged and resizes raise SizeChanged. Dragging the left or top
            // edge changes both position and size, so both handlers can run for a single drag.
            this.LocationChanged += Window_LocationChanged;
            this.SizeChanged += Window_SizeChanged;
            // LayoutUpdated is raised after every layout pass anywhere in the window, so this
            // handler runs very often and should stay cheap.
            this.LayoutUpdated += Window_LayoutUpdated;
            // Closing can be cancelled by its handler, which is what lets the window refuse to
            // close.
            this.Closing += Window_Closing;
            // KeyDown bubbles, so this handler receives keys from focused WPF elements anywhere in
            // the window. It does not see keys that an inner handler has already marked handled.
            this.KeyDown += Window_KeyDown;

            // The root grid is created now, but it only becomes the window's Content, and gets its
            // four rows, near the end of the method.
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
            // Save As is wired only to this menu item. No toolbar button in this method gets
            // btnSaveProjectAs_Click.
            mnuItemFileSaveProjectAs = new MenuItem();
            mnuItemFileSaveProjectAs.Click += btnSaveProjectAs_Click;
            mnuItemFileExit = new MenuItem();
            mnuItemFileExit.Click += mnuItemFileExit_Click;
            mnuItemOptions = new MenuItem();
            mnuItemOptionsLanguage = new MenuItem();
            mnuItemOptionsLanguage.Click += btnChangeLanguage_Click;
            mnuItemOptionsConsolleFont = new MenuItem();
            mnuItemOptionsConsolleFont.Click += btnChangeConsolleFont_Click;
            // This item is made checkable further down. WPF flips IsChecked before raising Click,
            // so the handler already sees the new state.
            mnuItemOptionsViewHiddenProps = new MenuItem();
            mnuItemOptionsViewHiddenProps.Click += btnToggleViewHiddenProps_Click;
            mnuItemOptionsResolution = new MenuItem();
            // The resolution items are checkable too, so their IsChecked is likewise toggled
            // before their Click handlers run.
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
            // Options lists its items in this order: language, console font, hidden properties,
            // then the resolution submenu.
            mnuItemOptions.Items.Add(mnuItemOptionsLanguage);
            mnuItemOptions.Items.Add(mnuItemOptionsConsolleFont);
            mnuItemOptions.Items.Add(mnuItemOptionsViewHiddenProps);
            mnuItemOptions.Items.Add(mnuItemOptionsResolution);
            // File comes before Options in the menu bar because it is added first.
            mnuMain.Items.Add(mnuItemFile);
            mnuMain.Items.Add(mnuItemOptions);

            // Main toolbar
            toolBarMain = new ToolBar();
            // The toolbar buttons get their symbols later. They are then put into toolBarMain from
            // one array, which also inserts the separators.
            btnNewProject = new Button();
            btnNewProject.Click += btnNewProject_Click;
            btnOpenProject = new Button();
            btnOpenProject.Click += btnOpenProject_Click;
            btnSaveProject = new Button();
            btnSaveProject.Click += btnSaveProject_Click;
            // Undo and Redo are disabled further down, so they stay unavailable until other code
            // enables them.
            btnUndo = new Button();
            btnUndo.Click += btnUndo_Click;
            btnRedo = new Button();
            btnRedo.Click += btnRedo_Click;
            // The rotation drop-down's face is an icon and a text side by side, and the four
            // rotation items open below it.
            btnChangeDisplayRotation = new Xtk.DropDownButton();
            imgChangeDisplayRotation = new Image();
            txbChangeDisplayRotation = new TextBlock();
            // The rotation items are MenuItems placed in a StackPanel, not in a Menu, and they
            // still raise Click when pressed.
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
            // Start and stop come in pairs. Each stop button starts disabled below, while its
            // start button starts enabled.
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
            // This handler is attached before SelectedIndex is set near the end of the method, so
            // it can already run there. At that point every field exists, but the floor table and
            // import/export pages are still empty.
            tabMain.SelectionChanged += tabMain_SelectionChanged;
            // MouseLeftButtonUp bubbles as well. Clicks that a child, such as a button, has
            // already handled do not reach this handler.
            tabMain.MouseLeftButtonUp += tabMain_MouseLeftButtonUp;
            tabMainEditor = new TabItem();
            // Keys pressed inside the editor page reach this handler before the window's KeyDown,
            // because the event bubbles from the tab up to the window.
            tabMainEditor.KeyDown += tabMainEditor_KeyDown;
            tabMainEditor.KeyUp += tabMainEditor_KeyUp;
            // Three columns are defined for this grid further down: the picture, the splitter and
            // the properties panel.
            tabMainEditorLayoutGrid = new Grid();

            // The picture surface is a Windows Forms PictureBox hosted inside WPF. The handlers
            // below are Windows Forms events with Windows Forms argument types, not WPF routed
            // events.
            picImageHost = new ScrollableWindowsFormsHost();
            // This is a Windows Forms control, so it takes no part in WPF layout, styles or routed
            // events. It is reached only through the host.
            picImage = new Forms.PictureBox();
            // Click and DoubleClick are both hooked. A double click on a Windows Forms control
            // raises Click first, so picImage_Click also runs on every double click.
            picImage.Click += picImage_Click;
            picImage.DoubleClick += picImage_DoubleClick;
            // The Windows Forms mouse events carry Forms.MouseEventArgs. Their coordinates are in
            // the picture box's own client pixels, not WPF device-independent units.
            picImage.MouseDown += picImage_MouseDown;
            picImage.MouseUp += picImage_MouseUp;
            picImage.MouseMove += picImage_MouseMove;
            // MouseEnter and MouseLeave fire as the pointer crosses the picture box's edges.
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
            // Collapse fires when the context menu closes, whether or not an item was chosen.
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
            // The separator item gets no handler. Its Text is set to a single dash below, which
            // Windows Forms draws as a separator line.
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
            // The add button's drop-down holds the three new-field items and the restore submenu,
            // placed in a vertical Menu further down.
            btnAddRect = new Xtk.DropDownButton();
            btnAddNewAnimationRect = new MenuItem();
            btnAddNewAnimationRect.Click += btnAddNewAnimationRect_Click;
            btnAddNewImageRect = new MenuItem();
            btnAddNewImageRect.Click += btnAddNewImageRect_Click;
            btnAddNewTextRect = new MenuItem();
            btnAddNewTextRect.Click += btnAddNewTextRect_Click;
            // No Click handler is set here. The restore menu's entries are generated from its
            // items, and each one gets menuItemHiddenState_Click through an EventSetter in its
            // container style below.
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
            // Its drop-down starts as an empty StackPanel inside a ScrollViewer, so any entries in
            // it are added elsewhere. Opened is raised each time the drop-down opens.
            btnCopyFieldPropertiesFrom = new Xtk.DropDownButton();
            btnCopyFieldPropertiesFrom.Opened += btnCopyFieldPropertiesFrom_Opened;
            // The two lock toggles start unchecked and show unlocked images. Checked and Unchecked
            // fire both on clicks and when IsChecked is set in code.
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
            // This SelectionChanged also bubbles up to tabMain's handler, because this tab control
            // sits inside the editor page.
            tabParamsGroups.SelectionChanged += tabParamsGroups_SelectionChanged;
            tabGroupMainScreen = new TabItem();
            groupMainScreen = new ParametersGroup();
            groupMainScreen.SomeValueChanged += groupOfParams_SomeValueChanged;
            // Both groups share the value-changed and toolbar-sync handlers, so those handlers
            // serve both screens. Only the main screen's group is hooked to
            // BackgroundImagesChanged.
            groupMainScreen.BackgroundImagesChanged += groupMainParams_BackgroundImagesChanged;
            groupMainScreen.ToolbarButtonsSynchNeeded += groupOfParams_ToolbarButtonsSynchNeeded;
            tabGroupEmergencyScreen = new TabItem();
            // GotFocus is a routed event that bubbles. This handler also runs when a child inside
            // the tab receives focus.
            tabGroupEmergencyScreen.GotFocus += tabGroupEmergencyScreen_GotFocus;
            groupEmergencyScreen = new ParametersGroup();
            groupEmergencyScreen.SomeValueChanged += groupOfParams_SomeValueChanged;
            groupEmergencyScreen.ToolbarButtonsSynchNeeded += groupOfParams_ToolbarButtonsSynchNeeded;

            // Floor table
            tabFloorTable = new TabItem();
            // GotFocus bubbles, so this runs whenever focus moves to any element inside the floor
            // table page, not only to the tab header.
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
            // CurrentCellChanged fires when the keyboard or mouse moves the current cell. That is
            // separate from the selected cells, which SelectedCellsChanged reports.
            gridFloorTable.CurrentCellChanged += gridFloorTable_CurrentCellChanged;
            // For one edit, the DataGrid raises BeginningEdit, then CellEditEnding, then
            // RowEditEnding when the row edit is committed or cancelled. Each ending event reports
            // which through EditAction, and BeginningEdit can be cancelled.
            gridFloorTable.RowEditEnding += gridFloorTable_RowEditEnding;
            gridFloorTable.BeginningEdit += gridFloorTable_BeginningEdit;
            gridFloorTable.CellEditEnding += gridFloorTable_CellEditEnding;
            // LoadingRow fires as a row container is prepared for an item. It can fire again for
            // rows that are regenerated, for example after the items source changes.
            gridFloorTable.LoadingRow += gridFloorTable_LoadingRow;
            gridFloorTable.RowDetailsVisibilityChanged += gridFloorTable_RowDetailsVisibilityChanged;
            // This SelectionChanged is also a routed event and reaches tabMain_SelectionChanged
            // unless it is marked handled.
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

            // Template columns show nothing until their CellTemplate is set further down. The
            // voice columns get theirs in the language loop.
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
            // Like the floor table, the service messages DataGrid scrolls inside this outer
            // ScrollViewer.
            scrollGridServiceMessages = new ScrollViewer();

            gridServiceMessages = new Wtk.DataGrid();
            // Unlike the floor table, no edit-ending events are hooked on this grid.
            gridServiceMessages.CurrentCellChanged += gridServiceMessages_CurrentCellChanged;
            gridServiceMessages.BeginningEdit += gridServiceMessages_BeginningEdit;
            gridServiceMessages.LoadingRow += gridServiceMessages_LoadingRow;
            gridServiceMessages.MouseDoubleClick += gridServiceMessages_MouseDoubleClick;
            gridServiceMessages.PreviewMouseWheel += gridServiceMessages_PreviewMouseWheel;
            // GotFocus bubbles from the cells and editors inside the grid, so it also runs as
            // focus moves between them.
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
            // KeyDown on a ComboBox reaches this handler only for keys the combo does not handle
            // itself.
            cboDrives.KeyDown += cboDrives_KeyDown;
            // This SelectionChanged also bubbles to tabMain's handler, because the combo lives
            // inside the import/export page.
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

            // Window: menu, toolbar, tabs and status bar, one row each
            Width = 1280;
            Height = 860;
            WindowStartupLocation = WindowStartupLocation.CenterScreen;
            // Nothing in the window shows until its Content is set to the root grid.
            Content = LayoutRoot;
            // Only the tabs row is star-sized, so the menu, toolbar and status bar take their
            // natural height and the tabs get all the rest. In an 800 px client area where those
            // three take 24, 30 and 22, the tabs get 724.
            _AddRows(LayoutRoot, GridLength.Auto, GridLength.Auto, new GridLength(1, GridUnitType.Star), GridLength.Auto);
            _Place(LayoutRoot, mnuMain, 0, 0);
            _Place(LayoutRoot, toolBarMain, 1, 0);
            _Place(LayoutRoot, tabMain, 2, 0);
            _Place(LayoutRoot, statusBarMain, 3, 0);
            // The progress bar gets a fixed 200 by 14 size in the status bar, to the right of the
            // label.
            statusProgressBar.Width = 200;
            statusProgressBar.Height = 14;

            // Menu (the texts come from UpdateStrings, but for the file menu and the device models)
            mnuItemFile.Header = "File";
            mnuItemOptionsViewHiddenProps.IsCheckable = true;
            mnuItemOptionsResolution28.Header = "TFT 2.8\"";
            mnuItemOptionsResolution28.IsCheckable = true;
            mnuItemOptionsResolution43.Header = "TFT 4.3\"";
            mnuItemOptionsResolution43.IsCheckable = true;
            mnuItemOptionsResolution7.Header = "TFT 7\"";
            mnuItemOptionsResolution7.IsCheckable = true;

            // Main toolbar; the drop-down buttons hold the rotations and the voice languages
            btnNewProject.Content = "\U0001F4C4";
            btnOpenProject.Content = "\U0001F4C2";
            btnSaveProject.Content = "\U0001F4BE";
            btnUndo.Content = "\u21B6";
            btnUndo.IsEnabled = false;
            btnRedo.Content = "\u21B7";
            btnRedo.IsEnabled = false;
            // The four rotation icons are loaded from relative image paths and become the rotation
            // items' Icons just below.
            imgDeg0Style0.Source = new BitmapImage(new Uri("Images/rotate_0.png", UriKind.Relative));
            imgDeg90Style0.Source = new BitmapImage(new Uri("Images/rotate_90.png", UriKind.Relative));
            imgDeg180Style0.Source = new BitmapImage(new Uri("Images/rotate_180.png", UriKind.Relative));
            imgDeg270Style0.Source = new BitmapImage(new Uri("Images/rotate_270.png", UriKind.Relative));
            btnRotate0Deg.Header = "0\u00B0";
            btnRotate0Deg.Icon = imgDeg0Style0;
            btnRotate90Deg.Header = "90\u00B0";
            btnRotate90Deg.Icon = imgDeg90Style0;
            btnRotate180Deg.Header = "180\u00B0";
            btnRotate180Deg.Icon = imgDeg180Style0;
            btnRotate270Deg.Header = "270\u00B0";
            btnRotate270Deg.Icon = imgDeg270Style0;
            // Only the face's icon gets a fixed 16 by 16 size; the menu item icons keep their own
            // size.
            imgChangeDisplayRotation.Width = 16;
            imgChangeDisplayRotation.Height = 16;
            txbChangeDisplayRotation.Margin = new Thickness(4, 0, 0, 0);
            // The face is a horizontal StackPanel of icon and text. The drop-down is a vertical
            // StackPanel of the four rotation items in 0, 90, 180, 270 order.
            btnChangeDisplayRotation.Content = _Panel(Orientation.Horizontal, imgChangeDisplayRotation, txbChangeDisplayRotation);
            btnChangeDisplayRotation.DropDownContent = _Panel(Orientation.Vertical, btnRotate0Deg, btnRotate90Deg, btnRotate180Deg, btnRotate270Deg);
            btnToggleEnableRulers.Content = "\U0001F4CF";
            btnChooseVoicerLangColumns.Content = txbChooseVoicerLangColumns;
            btnChooseVoicerLangColumns.DropDownContent = _Panel(Orientation.Vertical, btnToggleVoicerEn, btnToggleVoicerIt, btnToggleVoicerFr,
                btnToggleVoicerDe, btnToggleVoicerRu, btnToggleVoicerEs, btnToggleVoicerPt, btnToggleVoicerCz);
            btnStartAnimation.Content = "\u25B6";
            btnStopAnimation.Content = "\u25A0";
            btnStopAnimation.IsEnabled = false;
            btnStartPlayList.Content = "\u25B7";
            btnStopPlayList.Content = "\u25A1";
            btnStopPlayList.IsEnabled = false;
            btnStartAudio.Content = "\u266B\u25B6";
            btnStopAudio.Content = "\u266B\u25A0";
            btnStopAudio.IsEnabled = false;
            // The array fixes the toolbar order. Each Separator is a new instance because an
            // element can have only one parent, and ToolBar restyles the separators it contains
            // into its thin divider look.
            foreach (UIElement item in new UIElement[] { btnNewProject, btnOpenProject, btnSaveProject, new Separator(), btnUndo, btnRedo, new Separator(),
                btnChangeDisplayRotation, btnToggleEnableRulers, btnChooseVoicerLangColumns, new Separator(),
                btnStartAnimation, btnStopAnimation, btnStartPlayList, btnStopPlayList, btnStartAudio, btnStopAudio })
                toolBarMain.Items.Add(item);

            // The voice languages: a toggle each, and a column in both tables whose header is the
            // language's code, which the tables' handlers test
            string[] voicerLanguages = Global.Languages;
            MenuItem[] voicerToggles = { btnToggleVoicerEn, btnToggleVoicerIt, btnToggleVoicerFr, btnToggleVoicerDe,
                btnToggleVoicerRu, btnToggleVoicerEs, btnToggleVoicerPt, btnToggleVoicerCz };
            Wtk.DataGridTemplateColumn[] floorVoiceColumns = { gridFloorSynthWav0, gridFloorSynthWav1, gridFloorSynthWav2, gridFloorSynthWav3,
                gridFloorSynthWav4, gridFloorSynthWav5, gridFloorSynthWav6, gridFloorSynthWav7 };
            Wtk.DataGridTemplateColumn[] serviceVoiceColumns = { gridServiceSynthWav0, gridServiceSynthWav1, gridServiceSynthWav2, gridServiceSynthWav3,
                gridServiceSynthWav4, gridServiceSynthWav5, gridServiceSynthWav6, gridServiceSynthWav7 };
            TextBlock[] voiceHeaders = { txbFloorTableSynthLang0, txbFloorTableSynthLang1, txbFloorTableSynthLang2, txbFloorTableSynthLang3,
                txbFloorTableSynthLang4, txbFloorTableSynthLang5, txbFloorTableSynthLang6, txbFloorTableSynthLang7,
                txbServMsgSynthLang0, txbServMsgSynthLang1, txbServMsgSynthLang2, txbServMsgSynthLang3,
                txbServMsgSynthLang4, txbServMsgSynthLang5, txbServMsgSynthLang6, txbServMsgSynthLang7 };
            // For example, take i = 2 with eight languages. Floor header 2 and voiceHeaders[10]
            // (service header 2) get Languages[2], toggle 2 becomes a checkable item titled with
            // it, and synth column 2 in both grids shows VoiceMessages[2].
            for (int i = 0; i < voicerLanguages.Length; i++)
            {
                voiceHeaders[i].Text = voicerLanguages[i];
                voiceHeaders[i + voicerLanguages.Length].Text = voicerLanguages[i];
                voicerToggles[i].Header = voicerLanguages[i];
                voicerToggles[i].IsCheckable = true;
                // StaysOpenOnClick asks the item not to close its drop-down when clicked, so
                // several languages can be switched in one opening.
                voicerToggles[i].StaysOpenOnClick = true;
                floorVoiceColumns[i].Header = voicerLanguages[i];
                // The path becomes VoiceMessages[0], VoiceMessages[1] and so on, an indexer on the
                // row item. A row without such a member gives a binding error and an empty cell,
                // not an exception.
                floorVoiceColumns[i].CellTemplate = _TextCellTemplate(typeof(TextBlock), TextBlock.TextProperty, new Binding(string.Format("VoiceMessages[{0}]", i)) { Converter = new FileNameConverter() });
                serviceVoiceColumns[i].Header = voicerLanguages[i];
                // One DataTemplate serves both grids. A template is only a recipe, and each cell
                // builds its own TextBlock from it, so sharing the template shares no elements.
                serviceVoiceColumns[i].CellTemplate = floorVoiceColumns[i].CellTemplate;
            }

            // Editor tab: the picture, a splitter and the properties of the selected screen's fields
            tabMain.Items.Add(tabMainEditor);
            tabMain.Items.Add(tabFloorTable);
            tabMain.Items.Add(tabImportExport);
            tabMainEditor.Content = tabMainEditorLayoutGrid;
            // The picture column takes the leftover width. With the 1280 wide window, the 440 px
            // properties column and the 5 px splitter, it gets about 835 px, less borders and
            // padding.
            tabMainEditorLayoutGrid.ColumnDefinitions.Add(new ColumnDefinition() { Width = new GridLength(1, GridUnitType.Star) });
            tabMainEditorLayoutGrid.ColumnDefinitions.Add(new ColumnDefinition() { Width = GridLength.Auto });
            // MinWidth 300 keeps the splitter from squeezing the properties column below 300 px;
            // the picture column has no minimum.
            tabMainEditorLayoutGrid.ColumnDefinitions.Add(new ColumnDefinition() { Width = new GridLength(440), MinWidth = 300 });
            _Place(tabMainEditorLayoutGrid, new ScrollViewer() { Content = picImageHost, HorizontalScrollBarVisibility = ScrollBarVisibility.Auto, VerticalScrollBarVisibility = ScrollBarVisibility.Auto }, 0, 0);
            gridSplitterMain.Width = 5;
            gridSplitterMain.ResizeDirection = GridResizeDirection.Columns;
            // PreviousAndNext makes a drag move width between the picture column and the
            // properties column on either side of the splitter.
            gridSplitterMain.ResizeBehavior = GridResizeBehavior.PreviousAndNext;
            _Place(tabMainEditorLayoutGrid, gridSplitterMain, 0, 1);
            // The properties side stacks the button panel over the parameter tabs. The tabs row is
            // star-sized and takes the height the buttons leave.
            Grid propertiesGrid = new Grid();
            _AddRows(propertiesGrid, GridLength.Auto, new GridLength(1, GridUnitType.Star));
            _Place(propertiesGrid, toolBarProps, 0, 0);
            _Place(propertiesGrid, tabParamsGroups, 1, 0);
            _Place(tabMainEditorLayoutGrid, propertiesGrid, 0, 2);
            // Top-left alignment keeps the host at its own size in the scroll viewer's corner,
            // rather than stretched or centred.
            picImageHost.HorizontalAlignment = HorizontalAlignment.Left;
            picImageHost.VerticalAlignment = VerticalAlignment.Top;
            // Windows Forms opens this menu by itself on a right click on the picture box, after
            // raising Popup.
            picImage.ContextMenu = mnuPictureContext;
            mnuItemPicCtxSeparator1.Text = "-";
            // The context menu shows its items in this order, with the separator between the
            // background color item and the analog clock item.
            mnuPictureContext.MenuItems.AddRange(new Forms.MenuItem[] { mnuItemPicCtxUsed, mnuItemPicCtxFont, mnuItemPicCtxFontColor,
                mnuItemPicCtxPreviewText, mnuItemPicCtxAltPreviewText, mnuItemPicCtxImageAnimationSpeed, mnuItemPicCtxStaticImages,
                mnuItemPicCtxBackColor, mnuItemPicCtxSeparator1, mnuItemPicCtxAnalogClockStyle, mnuItemPicCtxMultimediaFiles, mnuItemPicCtxSendBackward });
            tabGroupMainScreen.Content = groupMainScreen;
            tabGroupEmergencyScreen.Content = groupEmergencyScreen;
            tabParamsGroups.Items.Add(tabGroupMainScreen);
            tabParamsGroups.Items.Add(tabGroupEmergencyScreen);
            // The first tabs are selected here, before any screen is loaded, rather than amid a layout
            tabMain.SelectedIndex = 0;
            tabParamsGroups.SelectedIndex = 0;

            // Properties toolbar; the restore menu lists the screen's deleted lift states
            Style hiddenStateStyle = new Style(typeof(MenuItem));
            hiddenStateStyle.Setters.Add(new Setter(MenuItem.HeaderProperty, new Binding("Description")));
            hiddenStateStyle.Setters.Add(new EventSetter(MenuItem.ClickEvent, new RoutedEventHandler(menuItemHiddenState_Click)));
            mnuRestoreHiddenStates.ItemContainerStyle = hiddenStateStyle;
            // A Menu is used so the restore item can open its own submenu. A Menu lays out its
            // items horizontally by default, so a StackPanel turns the list vertical.
            Menu addRectMenu = new Menu() { ItemsPanel = new ItemsPanelTemplate(new FrameworkElementFactory(typeof(StackPanel))) };
            foreach (MenuItem item in new MenuItem[] { btnAddNewAnimationRect, btnAddNewImageRect, btnAddNewTextRect, mnuRestoreHiddenStates })
                addRectMenu.Items.Add(item);
            btnAddRect.Content = "+";
            btnAddRect.DropDownContent = addRectMenu;
            btnRemoveRect.Content = "\u2715";
            btnRenameRect.Content = "\u270E";
            btnMoveFieldUp.Content = "\u25B2";
            btnMoveFieldDown.Content = "\u25BC";
            btnResetValue.Content = "\u21BA";
            btnAlignObjectLeft.Content = "\u21E4";
            btnAlignObjectCenter.Content = "\u2194";
            btnAlignObjectRight.Content = "\u21E5";
            btnCopyFieldPropertiesFrom.Content = "\u2398";
            // MaxHeight 400 caps the copy-from list; beyond that height it scrolls.
            btnCopyFieldPropertiesFrom.DropDownContent = new ScrollViewer() { Content = new StackPanel(), MaxHeight = 400, VerticalScrollBarVisibility = ScrollBarVisibility.Auto };
            btnLockRectAutoSize.Content = new Image() { Width = 16, Height = 16, Source = new BitmapImage(new Uri("Images/unlocked.png", UriKind.Relative)) };
            btnLockImageAutoSize.Content = new Image() { Width = 16, Height = 16, Source = new BitmapImage(new Uri("Images/image-unlocked.png", UriKind.Relative)) };
            btnCollapseAll.Content = "\u229F";
            // Every button gets a 1 px margin and at least 24 px width, so each needs at least 26
            // px. Thirteen of them need at least 338 px in one row, more than the properties
            // column's 300 px minimum, so at that width they wrap.
            foreach (UIElement button in new UIElement[] { btnAddRect, btnRemoveRect, btnRenameRect, btnMoveFieldUp, btnMoveFieldDown, btnResetValue,
                btnAlignObjectLeft, btnAlignObjectCenter, btnAlignObjectRight, btnCopyFieldPropertiesFrom, btnLockRectAutoSize, btnLockImageAutoSize, btnCollapseAll })
            {
                ((FrameworkElement)button).Margin = new Thickness(1);
                ((FrameworkElement)button).MinWidth = 24;
                toolBarProps.Children.Add(button);
            }

            // Floor table tab: the floor table over the service messages. Above each table a grid of
            // headers sizes its columns: a text then its splitter for each column (the floor table
            // ends with the first floor spinner), the tables show no headers of their own
            tabFloorTable.Content = tabFloorTableLayoutGrid;
            // The floor table and service messages share the height 1 to 0.4 around a 1 px
            // splitter row. With 701 px available, the remaining 700 are shared out as 500 and
            // 200.
            _AddRows(tabFloorTableLayoutGrid, new GridLength(1, GridUnitType.Star), new GridLength(1), new GridLength(0.4, GridUnitType.Star));
            _Place(tabFloorTableLayoutGrid, groupBoxFloorTable, 0, 0);
            // The splitter's row is 1 px high (Global.SwitchDisplayResolution): it overlaps the tables by 2 px
            gsFloorTableServicesSplitter.Height = 5;
            gsFloorTableServicesSplitter.Margin = new Thickness(0, -2, 0, -2);
            // A row splitter needs horizontal Stretch to span the full width. PreviousAndNext
            // makes a drag move height between the floor table and the service messages.
            gsFloorTableServicesSplitter.HorizontalAlignment = HorizontalAlignment.Stretch;
            gsFloorTableServicesSplitter.ResizeDirection = GridResizeDirection.Rows;
            gsFloorTableServicesSplitter.ResizeBehavior = GridResizeBehavior.PreviousAndNext;
            _Place(tabFloorTableLayoutGrid, gsFloorTableServicesSplitter, 1, 0);
            _Place(tabFloorTableLayoutGrid, groupBoxServiceMessages, 2, 0);

            groupBoxFloorTable.Content = tabFloorTableGrid;
            // Each group box holds two rows: the header grid at its natural height, then the table
            // taking the rest.
            _AddRows(tabFloorTableGrid, GridLength.Auto, new GridLength(1, GridUnitType.Star));
            spFirstFloor.Orientation = Orientation.Horizontal;
            spFirstFloor.Children.Add(txbFirstFloor);
            spFirstFloor.Children.Add(spinFirstFloor);
            txbFirstFloor.VerticalAlignment = VerticalAlignment.Center;
            // The first-floor number is a TextBlock bound to FirstFloor on the inherited
            // DataContext. It is right-aligned with a 20 px minimum, so one- and two-digit numbers
            // take the same width.
            TextBlock firstFloor = new TextBlock() { MinWidth = 20, TextAlignment = TextAlignment.Right };
            firstFloor.SetBinding(TextBlock.TextProperty, new Binding("FirstFloor"));
            spinFirstFloor.Content = firstFloor;
            // This builds 23 header columns: eleven star-sized texts with an 80 px minimum, eleven
            // 3 px splitters, and the first-floor panel in an Auto column at index 22. Synth
            // header 0 lands in column 6.
            _AddHeaderColumns(gridFloorTableColumnHeaders, new UIElement[] { txbFloorTableMessageHeader, gsFloorDescColumn, txbFloorTableImageHeader,
                gsFloorImageIndexColumn, txbFloorTableDescriptionHeader, gsFirstFloor, txbFloorTableSynthLang0, gsSynthMsg0, txbFloorTableSynthLang1, gsSynthMsg1,
                txbFloorTableSynthLang2, gsSynthMsg2, txbFloorTableSynthLang3, gsSynthMsg3, txbFloorTableSynthLang4, gsSynthMsg4, txbFloorTableSynthLang5,
                gsSynthMsg5, txbFloorTableSynthLang6, gsSynthMsg6, txbFloorTableSynthLang7, gsSynthMsg7, spFirstFloor });
            // The header grid and the DataGrid are separate siblings. Nothing in this method ties
            // the header widths to the DataGrid's column widths.
            _Place(tabFloorTableGrid, gridFloorTableColumnHeaders, 0, 0);
            // A ScrollViewer measures its content with unlimited height. The DataGrid therefore
            // grows to fit all its rows, and the outer viewer does the vertical scrolling instead
            // of the grid's own scroll bar.
            scrollGridFloorTable.Content = gridFloorTable;
            _Place(tabFloorTableGrid, scrollGridFloorTable, 1, 0);
            _SetTableLook(gridFloorTable);
            // The message column shows a TextBlock and switches to a TextBox while edited.
            // TextBox.Text binds two-way by default, so an edit writes FloorText back to the row
            // item.
            gridFloorMessageColumn.CellTemplate = _TextCellTemplate(typeof(TextBlock), TextBlock.TextProperty, new Binding("FloorText"));
            gridFloorMessageColumn.CellEditingTemplate = _TextCellTemplate(typeof(TextBox), TextBox.TextProperty, new Binding("FloorText"));
            gridFloorDescription.CellTemplate = _TextCellTemplate(typeof(TextBlock), TextBlock.TextProperty, new Binding("FloorDescription"));
            gridFloorDescription.CellEditingTemplate = _TextCellTemplate(typeof(TextBox), TextBox.TextProperty, new Binding("FloorDescription"));
            // The image column's combo lives in CellTemplate, not CellEditingTemplate, so it works
            // without entering edit mode. Its ItemsSource and its selection both come from the row
            // item.
            FrameworkElementFactory imageCombo = new FrameworkElementFactory(typeof(ComboBox));
            imageCombo.SetBinding(ComboBox.ItemsSourceProperty, new Binding("ImageIndexes"));
            // The selection is bound OneWay, so a choice in the combo does not write
            // FloorImageIndexDesc back; gridFloorTableCombo_SelectionChanged receives the change
            // instead.
            imageCombo.SetBinding(ComboBox.SelectedItemProperty, new Binding("FloorImageIndexDesc") { Mode = BindingMode.OneWay });
            imageCombo.AddHandler(ComboBox.SelectionChangedEvent, new SelectionChangedEventHandler(gridFloorTableCombo_SelectionChanged));
            imageCombo.AddHandler(UIElement.MouseMoveEvent, new System.Windows.Input.MouseEventHandler(gridFloorTableCombo_MouseMove));
            // DropDownClosed is no routed event: each combo gets it as it loads
            imageCombo.AddHandler(FrameworkElement.LoadedEvent, new RoutedEventHandler((combo, args) =>
            {
                ((ComboBox)combo).DropDownClosed -= gridFloorTableCombo_DropDownClosed;
                ((ComboBox)combo).DropDownClosed += gridFloorTableCombo_DropDownClosed;
            }));
            // The Loaded handler removes before adding because Loaded can fire again when a cell's
            // combo is unloaded and reloaded. Removing an absent handler does nothing, so each
            // combo keeps a single subscription.
            gridFloorImageIndex.CellTemplate = new DataTemplate() { VisualTree = imageCombo };

            groupBoxServiceMessages.Content = tabFloorTableServiceMessagesGrid;
            _AddRows(tabFloorTableServiceMessagesGrid, GridLength.Auto, new GridLength(1, GridUnitType.Star));
            // This builds 18 header columns: the description text and its splitter, then eight
            // text and splitter pairs, so synth header 0 sits in column 2. With 80 px texts and 3
            // px splitters, the row needs at least 9 × 80 + 9 × 3 = 747 px.
            _AddHeaderColumns(gridServiceMessagesColumnHeaders, new UIElement[] { txbServMsgDescHeader, gsServMsgDescColumn, txbServMsgSynthLang0, gsSynthServMsg0,
                txbServMsgSynthLang1, gsSynthServMsg1, txbServMsgSynthLang2, gsSynthServMsg2, txbServMsgSynthLang3, gsSynthServMsg3, txbServMsgSynthLang4,
                gsSynthServMsg4, txbServMsgSynthLang5, gsSynthServMsg5, txbServMsgSynthLang6, gsSynthServMsg6, txbServMsgSynthLang7, gsSynthServMsg7 });
            _Place(tabFloorTableServiceMessagesGrid, gridServiceMessagesColumnHeaders, 0, 0);
            scrollGridServiceMessages.Content = gridServiceMessages;
            _Place(tabFloorTableServiceMessagesGrid, scrollGridServiceMessages, 1, 0);
            _SetTableLook(gridServiceMessages);
            // Only a display template is set. A template column without a CellEditingTemplate
            // falls back to CellTemplate, so an edit here shows the same TextBlock.
            gridServiceMessagesDescColumn.CellTemplate = _TextCellTemplate(typeof(TextBlock), TextBlock.TextProperty, new Binding("Description"));

            // Import / export tab: the export target and the project number, then the export's log
            tabImportExport.Content = tabExportProjectLayoutGrid;
            _AddRows(tabExportProjectLayoutGrid, GridLength.Auto, new GridLength(1, GridUnitType.Star));
            cboDrives.Width = 260;
            lblExpProjNum.VerticalAlignment = VerticalAlignment.Center;
            cboExpProjNum.Width = 50;
            // The project numbers of the export: index 0 is the unnumbered project (sys, Project.ssd),
            // index N gives sysN, ProjectN.ssd, ...
            for (int i = 0; i < 10; i++)
                cboExpProjNum.Items.Add(i.ToString());
            // The items are strings, so SelectedIndex equals the project number: choosing "3"
            // gives index 3.
            cboExpProjNum.SelectedIndex = 0;
            // A shared 5 px horizontal margin spaces the controls evenly in their single row.
            foreach (FrameworkElement element in new FrameworkElement[] { cboDrives, btnBrowse, lblExpProjNum, cboExpProjNum, btnExport, btnImport })
                element.Margin = new Thickness(5, 0, 5, 0);
            _Place(tabExportProjectLayoutGrid, _Panel(Orientation.Horizontal, cboDrives, btnBrowse, lblExpProjNum, cboExpProjNum, btnExport, btnImport), 0, 0);
            // The log box is read-only but still selectable and scrollable. Consolas is
            // monospaced, so aligned text in the log keeps its columns.
            txtExportInfo.IsReadOnly = true;
            txtExportInfo.AcceptsReturn = true;
            txtExportInfo.VerticalScrollBarVisibility = ScrollBarVisibility.Auto;
            txtExportInfo.HorizontalScrollBarVisibility = ScrollBarVisibility.Auto;
            txtExportInfo.FontFamily = new FontFamily("Consolas");
            txtExportInfo.Margin = new Thickness(5);
            _Place(tabExportProjectLayoutGrid, txtExportInfo, 1, 0);
        }

        /// <summary>
        /// Appends one row per height in the given order, so the first height becomes row 0. With
        /// no heights, the grid keeps its single implicit row.
        /// </summary>
        private static void _AddRows(Grid grid, params GridLength[] heights)
        {
            foreach (GridLength height in heights)
                grid.RowDefinitions.Add(new RowDefinition() { Height = height });
        }

        /// <summary>
        /// Sets the attached row and column before adding the child. Children.Add throws
        /// InvalidOperationException if the element already has another parent, so each element can
        /// be placed only once.
        /// </summary>
        private static void _Place(Grid grid, UIElement element, int row, int column)
        {
            Grid.SetRow(element, row);
            Grid.SetColumn(element, column);
            grid.Children.Add(element);
        }

        /// <summary>
        /// Stacks the children in the order given. The same one-parent rule applies, so an element
        /// already in another panel cannot be passed in.
        /// </summary>
        private static StackPanel _Panel(Orientation orientation, params UIElement[] children)
        {
            StackPanel panel = new StackPanel() { Orientation = orientation };
            foreach (UIElement child in children)
                panel.Children.Add(child);
            return panel;
        }

        /// <summary>
        /// Lays out the headers of a table in one row, a column each: texts of 80 px at least,
        /// splitters of 3 px that resize the columns around them, and any other last element.
        /// </summary>
        private static void _AddHeaderColumns(Grid headers, UIElement[] elements)
        {
            for (int i = 0; i < elements.Length; i++)
            {
                // Each element gets the column at its own index. Elements that are neither
                // splitters nor TextBlocks keep an Auto column sized to their content.
                ColumnDefinition column = new ColumnDefinition() { Width = GridLength.Auto };
                GridSplitter splitter = elements[i] as GridSplitter;
                if (splitter != null)
                {
                    // A splitter in its own 3 px column with PreviousAndNext moves width between
                    // the text columns to its left and right, so texts and splitters must
                    // alternate.
                    column.Width = new GridLength(3);
                    splitter.HorizontalAlignment = HorizontalAlignment.Stretch;
                    splitter.ResizeDirection = GridResizeDirection.Columns;
                    splitter.ResizeBehavior = GridResizeBehavior.PreviousAndNext;
                    // The gray background makes the thin splitter visible between the headers.
                    splitter.Background = Brushes.Gray;
                }
                else if (elements[i] is TextBlock)
                {
                    // Text columns share the free width equally as star columns but never shrink
                    // below 80 px. Long texts end in an ellipsis instead of overflowing.
                    column.Width = new GridLength(1, GridUnitType.Star);
                    column.MinWidth = 80;
                    ((TextBlock)elements[i]).TextTrimming = TextTrimming.CharacterEllipsis;
                    ((TextBlock)elements[i]).Margin = new Thickness(3, 2, 3, 2);
                }
                headers.ColumnDefinitions.Add(column);
                _Place(headers, elements[i], 0, i);
            }
        }

        /// <summary>
        /// Hides the DataGrid headers because each table gets a separate header grid. It also fixes
        /// the row height at 25, turns off adding, deleting, sorting, reordering and resizing, and
        /// allows one selected item at a time.
        /// </summary>
        private static void _SetTableLook(Wtk.DataGrid grid)
        {
            // Without this, the DataGrid would add a column for each public property of the row
            // items, next to the template columns.
            grid.AutoGenerateColumns = false;
            grid.HeadersVisibility = Wtk.DataGridHeadersVisibility.None;
            grid.RowHeight = 25;
            grid.CanUserAddRows = false;
            grid.CanUserDeleteRows = false;
            grid.CanUserSortColumns = false;
            grid.CanUserReorderColumns = false;
            // Column widths cannot be dragged inside the grid itself; with the headers hidden,
            // there are no header grippers to drag anyway.
            grid.CanUserResizeColumns = false;
            grid.SelectionMode = Wtk.DataGridSelectionMode.Single;
        }

        /// <summary>
        /// Builds a one-element template. Each cell creates an element of elementType with
        /// textProperty bound and centred vertically in the 25 px row.
        /// </summary>
        private static DataTemplate _TextCellTemplate(Type elementType, DependencyProperty textProperty, Binding binding)
        {
            FrameworkElementFactory element = new FrameworkElementFactory(elementType);
            element.SetBinding(textProperty, binding);
            element.SetValue(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Center);
            return new DataTemplate() { VisualTree = element };
        }

        /// <summary>
        /// Shows a voice file by its name.
        /// </summary>
        private class FileNameConverter : IValueConverter
        {
            /// <summary>
            /// A null or non-string value becomes an empty string, and GetFileName of that is empty
            /// too. A value such as voices\en\floor1.wav shows as floor1.wav.
            /// </summary>
            public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
            {
                return System.IO.Path.GetFileName(value as string ?? "");
            }

            /// <summary>
            /// Conversion works one way only. The converter is used on TextBlock.Text, whose
            /// binding is one-way by default, so ConvertBack is not called there.
            /// </summary>
            public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
            {
                throw new NotSupportedException();
            }
        }

        #endregion
    }
}
