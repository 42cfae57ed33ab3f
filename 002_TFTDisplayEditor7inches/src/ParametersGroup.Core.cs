/*
 * Holds the state and the view of one screen's editor as a WPF user control: the list of display
 * fields (rects), the option rows shown in a three-column DataGrid with nested detail grids, and
 * the WinForms PictureBox the preview is drawn on. Init28 points the group at its parent window
 * and picture, can build the mode, the options and their row tree, and binds the grid; Clear
 * empties fields, rows and selections. Save, Load, WriteConfigFile and the export methods walk
 * m_DisplayRects in order, so each field handles its own section or files, and they branch on the
 * Resolution setting. Drawing goes through m_Graphics, which SynchGraphics makes again whenever
 * the picture's image is replaced; PaintDisplay draws everything, while DrawDisplayWithout and
 * RefreshDisplay keep a base image so that only moving or animating fields are redrawn. Text edits
 * of shared fields are copied to the other screen through the parent window, and the double-click
 * editors open dialogs and record undo steps.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Input;
using Xceed.Wpf.Toolkit;
using TFTDisplayEditor_7_inches.DisplayRects.Image;
using TFTDisplayEditor_7_inches.DisplayRects.Text;
using TFTDisplayEditor_7_inches.DisplayRects;
using LordaLia.Drawing.DisplayRects;
using LordaLia.Wpf.Controls;

using Forms = System.Windows.Forms;
using DrawingRectangle = System.Drawing.Rectangle;
using DrawingBitmap = System.Drawing.Bitmap;
using DrawingColor = System.Drawing.Color;

namespace TFTDisplayEditor_7_inches
{
    /// <summary>
    /// Editor of one screen (main or emergency): its fields, its options, the property grid that
    /// edits them and the drawing of the screen preview.
    /// </summary>
    public partial class ParametersGroup : UserControl
    {
        #region State

        /// <summary>
        /// Main window; OtherScreen uses it to find the other screen, and the dialogs use it as
        /// owner and for IsOpeningDialogNotify. Null until Init28, and each of those steps is
        /// skipped while it is null.
        /// </summary>
        private MainWindow m_Parent;
        /// <summary>
        /// Preview picture set by Init28; while it or its Image is null, SynchGraphics returns
        /// false and every drawing method returns without drawing.
        /// </summary>
        private Forms.PictureBox m_Picture;
        /// <summary>
        /// Graphics on m_Picture.Image; it is used directly only after SynchGraphics has checked it
        /// against the current image.
        /// </summary>
        private System.Drawing.Graphics m_Graphics;
        // The image m_Graphics draws on. The main window replaces the PictureBox image when the
        // picture is resized, and the Graphics then has to be made again.
        private System.Drawing.Image m_GraphicsImage;
        /// <summary>
        /// Put inside every section name this screen reads, such as
        /// "[RGB565.{prefix}CustomImage{i}]"; empty for the main screen. With a prefix "Abc",
        /// ScreenName gives "abc".
        /// </summary>
        private string m_fileSectionPrefix = "";

        /// <summary>
        /// Both are made by Init28 only when prependMainOptions is true; Save and Load skip each of
        /// them while it is null.
        /// </summary>
        private DisplayMode m_Mode;
        private DisplayOptions m_MainOptions;

        /// <summary>
        /// Top rows of the outer grid; Init28 makes this collection the grid's ItemsSource, so
        /// adding or clearing rows here updates the grid.
        /// </summary>
        private ObservableCollection<TargetDisplayParameter> m_TargetDisplayParameters;
        /// <summary>
        /// Every field of the screen, in the order they are drawn, saved, loaded and exported; a
        /// field later in the list is painted over the earlier ones.
        /// </summary>
        private List<DisplayRect> m_DisplayRects;
        /// <summary>
        /// Lists by kind of field; Clear empties them together with m_DisplayRects so no kind keeps
        /// fields of a previous screen.
        /// </summary>
        private List<ImageDisplayRect2> m_StandardImageRects;
        private List<GenericText> m_StandardTextRects;
        private List<GenericImage> m_CustomImageRects;
        private List<GenericText> m_CustomTextRects;
        private List<GenericAnimation> m_CustomAnimationRects;
        private List<LiftState> m_LiftStates;
        /// <summary>
        /// Emptied both by Init28 and by Clear; the constructor makes it, so it is not null
        /// afterwards.
        /// </summary>
        private ObservableCollection<TargetDisplayParameter> m_HiddenLiftStates;

        /// <summary>
        /// The user background. GetDisplayThumbnail prefers it, while VisibleBackground prefers
        /// m_SelectedBackGround.
        /// </summary>
        private BackgroundDisplayRect m_BackGround;
        private BackgroundImageDisplayRect m_SelectedBackGround;
        private DefaultUserBkGndImage m_DefaultUserBkGndImage;
        private SplashScreenImage m_SplashScreen;
        private ScreenSaver m_ScreenSaver;
        private LiftDir m_LiftDir;
        /// <summary>
        /// Clear stops it before dropping the reference.
        /// </summary>
        private PlayListDisplayRect m_PlayList;

        /// <summary>
        /// The field selected on the screen; the grid row for it is found through
        /// SelectedParameterFromRect.
        /// </summary>
        private DisplayRect m_SelectedRect;
        private DisplayRect m_AnimatingRect;
        private TargetDisplayParameter m_SelectedParameter;
        private DataGridRow m_LastClickedRow;
        private bool m_AutoDeselectingGridRows;
        private bool m_bToolbarSynched;

        // The screen drawn without some rects, and those rects: moving or animating rects are
        // drawn over this image.
        private DrawingBitmap m_BaseImage;
        /// <summary>
        /// The rects left out of m_BaseImage. RefreshDisplay compares it with SequenceEqual, so the
        /// same rects in another order count as different and cause the base image to be drawn
        /// again.
        /// </summary>
        private List<DisplayRect> m_BaseImageExcluded = new List<DisplayRect>();

        #endregion

        #region View

        /// <summary>
        /// The view is built in code by InitializeLayout; these fields hold its parts so that later
        /// code can reach them.
        /// </summary>
        private Grid LayoutRoot;
        private Grid gridPropsColumnHeaders;
        private TextBlock txbPropsDescriptionHeader;
        private TextBlock txbPropsValueHeader;
        private DataGrid gridProperties;
        private DataGridTemplateColumn gridPropsIconColumn;
        private DataGridTemplateColumn gridPropsDescriptionColumn;
        private DataGridTemplateColumn gridPropsValueColumn;

        /// <summary>
        /// Made once by CreateCellTemplates and shared by the outer grid and every nested detail
        /// grid.
        /// </summary>
        private DataTemplate m_IconCellTemplate;
        private DataTemplate m_DescriptionCellTemplate;
        private DataTemplate m_DetailsTemplate;
        /// <summary>
        /// Two selectors pick a template per row: the first for showing a value, the second for
        /// editing it.
        /// </summary>
        private TargetDisplayParameterTemplateSelector m_ValueCellTemplateSelector;
        private TargetDisplayParameterTemplateSelector m_ValueEditingTemplateSelector;

        #endregion

        #region Properties

        public DisplayMode Mode { get { return m_Mode; } }

        public DisplayOptions MainOptions { get { return m_MainOptions; } }

        public ObservableCollection<TargetDisplayParameter> TargetDisplayParameters { get { return m_TargetDisplayParameters; } }

        /// <summary>
        /// The list itself, not a copy: a caller that adds to it changes what is drawn, saved and
        /// exported.
        /// </summary>
        public List<DisplayRect> DisplayRects { get { return m_DisplayRects; } }

        public ObservableCollection<TargetDisplayParameter> HiddenLiftStates { get { return m_HiddenLiftStates; } }

        /// <summary>
        /// A plain field set: setting it neither redraws the picture nor selects a grid row.
        /// </summary>
        public DisplayRect SelectedRect
        {
            get { return m_SelectedRect; }
            set { m_SelectedRect = value; }
        }

        public TargetDisplayParameter SelectedParameter { get { return m_SelectedParameter; } }

        /// <summary>
        /// The top row of the selected rect. Child rows rebuilt later also point the rect at
        /// themselves, so the row is looked up in the grid list rather than taken from the rect.
        /// </summary>
        public TargetDisplayParameter SelectedParameterFromRect
        {
            // Null when nothing is selected or when no top row points at the selected rect;
            // FirstOrDefault returns the first matching row only.
            get
            {
                if (m_SelectedRect == null)
                    return null;
                return m_TargetDisplayParameters.FirstOrDefault(p => p.RelatedDisplayRect == m_SelectedRect);
            }
        }

        /// <summary>
        /// Null in the same cases as SelectedParameterFromRect.
        /// </summary>
        public TargetDisplayFieldsGroup SelectedFieldsGroup
        {
            get
            {
                TargetDisplayParameter par = SelectedParameterFromRect;
                return par != null ? par.ParentFieldGroup : null;
            }
        }

        public DisplayRect AnimatingRect
        {
            get { return m_AnimatingRect; }
            set { m_AnimatingRect = value; }
        }

        public BackgroundDisplayRect BackGroundRect { get { return m_BackGround; } }

        public LiftDir LiftDirRect { get { return m_LiftDir; } }

        public PlayListDisplayRect PlayList { get { return m_PlayList; } }

        /// <summary>
        /// Null until DrawDisplayWithout or RefreshDisplay runs; those dispose it and make a new
        /// one, so a reference held by a caller may point at a disposed bitmap.
        /// </summary>
        public DrawingBitmap BaseImage { get { return m_BaseImage; } }

        /// <summary>
        /// When the picture has no image, SynchGraphics returns false and the last Graphics comes
        /// back unchanged, which is null before Init28; AdjustTextRect tests for that null.
        /// </summary>
        public System.Drawing.Graphics Graphics
        {
            get
            {
                SynchGraphics();
                return m_Graphics;
            }
        }

        /// <summary>
        /// "main" for the screen without section prefix, else the lower-case prefix ("emerg").
        /// </summary>
        public string ScreenName
        {
            // The comparison is with the empty string, so a prefix of spaces still counts as a
            // section prefix.
            get { return m_fileSectionPrefix == "" ? "main" : m_fileSectionPrefix.ToLower(); }
        }

        #endregion

        #region Constructor and view

        /// <summary>
        /// The lists exist before InitializeLayout, but the grid gets no ItemsSource until Init28.
        /// </summary>
        public ParametersGroup()
        {
            m_TargetDisplayParameters = new ObservableCollection<TargetDisplayParameter>();
            m_DisplayRects = new List<DisplayRect>();
            m_StandardImageRects = new List<ImageDisplayRect2>();
            m_StandardTextRects = new List<GenericText>();
            m_CustomImageRects = new List<GenericImage>();
            m_CustomTextRects = new List<GenericText>();
            m_CustomAnimationRects = new List<GenericAnimation>();
            m_LiftStates = new List<LiftState>();
            m_HiddenLiftStates = new ObservableCollection<TargetDisplayParameter>();

            InitializeLayout();
        }

        /// <summary>
        /// Builds the view: a header row over the property grid. Each grid row can show the
        /// rows of its Details in a nested grid, two levels deep.
        /// </summary>
        private void InitializeLayout()
        {
            // Must run first: InitializePropertiesGrid puts m_IconCellTemplate and the other
            // templates into the columns, and they would be null if made later.
            CreateCellTemplates();

            LayoutRoot = new Grid();
            // Header row as high as its text; the grid takes all the remaining height.
            LayoutRoot.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
            LayoutRoot.RowDefinitions.Add(new RowDefinition { Height = new GridLength(1, GridUnitType.Star) });

            // Columns 0, 2 and 4 line up with the icon, description and value columns of the
            // grid (FitGridsWidth); 1 and 3 are separators.
            gridPropsColumnHeaders = new Grid();
            // i % 2 == 1 gives the 1-pixel columns 1 and 3; columns 0, 2 and 4 size to their
            // content.
            for (int i = 0; i < 5; i++)
                gridPropsColumnHeaders.ColumnDefinitions.Add(new ColumnDefinition { Width = (i % 2 == 1) ? new GridLength(1) : GridLength.Auto });
            // i takes 1 and then 3, one border per separator column.
            for (int i = 1; i < 5; i += 2)
            {
                Border separator = new Border { Background = System.Windows.SystemColors.ActiveBorderBrush };
                Grid.SetColumn(separator, i);
                gridPropsColumnHeaders.Children.Add(separator);
            }
            // Column 0 gets no header text, as the icon column has none.
            txbPropsDescriptionHeader = new TextBlock { Margin = new Thickness(3, 1, 3, 1), FontWeight = FontWeights.Bold };
            Grid.SetColumn(txbPropsDescriptionHeader, 2);
            gridPropsColumnHeaders.Children.Add(txbPropsDescriptionHeader);
            txbPropsValueHeader = new TextBlock { Margin = new Thickness(3, 1, 3, 1), FontWeight = FontWeights.Bold };
            Grid.SetColumn(txbPropsValueHeader, 4);
            gridPropsColumnHeaders.Children.Add(txbPropsValueHeader);
            Grid.SetRow(gridPropsColumnHeaders, 0);
            LayoutRoot.Children.Add(gridPropsColumnHeaders);

            gridProperties = new DataGrid();
            // Level 0 gives the outer grid the gridProperties_SelectionChanged handler and a
            // details template.
            InitializePropertiesGrid(gridProperties, 0);
            // The indexes follow the order InitializePropertiesGrid adds the columns: icon,
            // description, value.
            gridPropsIconColumn = gridProperties.Columns[0] as DataGridTemplateColumn;
            gridPropsDescriptionColumn = gridProperties.Columns[1] as DataGridTemplateColumn;
            gridPropsValueColumn = gridProperties.Columns[2] as DataGridTemplateColumn;
            // Keys, mouse clicks and double clicks inside the nested grids reach these handlers
            // of the outer grid too.
            gridProperties.PreviewKeyDown += gridProperties_PreviewKeyDown;
            gridProperties.PreviewMouseDown += gridProperties_PreviewMouseDown;
            gridProperties.MouseLeftButtonUp += gridProperties_MouseLeftButtonUp;
            gridProperties.MouseDoubleClick += gridProperties_MouseDoubleClick;
            // Row 1 is the star row, so the grid gets the height left under the headers.
            Grid.SetRow(gridProperties, 1);
            LayoutRoot.Children.Add(gridProperties);

            // The whole layout replaces the control's content.
            Content = LayoutRoot;
        }

        /// <summary>
        /// Columns, settings and handlers of the outer grid (level 0) and of the nested detail
        /// grids (levels 1 and 2). The rows keep references to their grid rows, so rows are not
        /// virtualized.
        /// </summary>
        private void InitializePropertiesGrid(DataGrid grid, int level)
        {
            // All columns are the three template columns added below; the user cannot add, delete,
            // sort or reorder rows or columns.
            grid.AutoGenerateColumns = false;
            grid.CanUserAddRows = false;
            grid.CanUserDeleteRows = false;
            grid.CanUserReorderColumns = false;
            grid.CanUserResizeRows = false;
            grid.CanUserSortColumns = false;
            grid.HeadersVisibility = DataGridHeadersVisibility.None;
            grid.GridLinesVisibility = DataGridGridLinesVisibility.None;
            // One full row at a time, so a click selects the whole row and SelectedItem is that
            // row's parameter.
            grid.SelectionMode = DataGridSelectionMode.Single;
            grid.SelectionUnit = DataGridSelectionUnit.FullRow;
            // Row details start hidden, so a row's nested grid shows only when its details are
            // made visible.
            grid.RowDetailsVisibilityMode = DataGridRowDetailsVisibilityMode.Collapsed;
            grid.EnableRowVirtualization = false;

            // Column headers are the names the grid handlers test ("Icon", "Description").
            grid.Columns.Add(new DataGridTemplateColumn { Header = "Icon", CellTemplate = m_IconCellTemplate, IsReadOnly = true });
            grid.Columns.Add(new DataGridTemplateColumn { Header = "Description", CellTemplate = m_DescriptionCellTemplate, IsReadOnly = true });
            // The value column takes its templates from the selectors, so each row's PropertyTypes
            // picks a TextBlock, wrapped text, combo or spinner.
            grid.Columns.Add(new DataGridTemplateColumn { Header = "Value", CellTemplateSelector = m_ValueCellTemplateSelector, CellEditingTemplateSelector = m_ValueEditingTemplateSelector });

            // Every level gets the same row, edit, cell and details handlers; only the selection
            // handler below differs.
            grid.LoadingRow += gridProperties_LoadingRow;
            grid.BeginningEdit += gridProperties_BeginningEdit;
            grid.CellEditEnding += gridProperties_CellEditEnding;
            grid.RowEditEnding += gridProperties_RowEditEnding;
            grid.CurrentCellChanged += gridProperties_CurrentCellChanged;
            grid.SelectedCellsChanged += gridProperties_SelectedCellsChanged;
            grid.RowDetailsVisibilityChanged += gridProperties_RowDetailsVisibilityChanged;
            grid.LoadingRowDetails += gridProperties_LoadingRowDetails;

            // Level 0 is the outer grid, 1 a grid nested in one of its rows, and any level above 1
            // uses the level-2 handler.
            switch (level)
            {
                case 0:
                    grid.SelectionChanged += gridProperties_SelectionChanged;
                    break;
                case 1:
                    grid.SelectionChanged += gridPropsDetailsLev1_SelectionChanged;
                    break;
                default:
                    grid.SelectionChanged += gridPropsDetailsLev2_SelectionChanged;
                    break;
            }

            // Level-2 grids get no details template, which ends the nesting: outer grid, then
            // level 1, then level 2.
            if (level < 2)
                grid.RowDetailsTemplate = m_DetailsTemplate;
        }

        /// <summary>
        /// Loaded can run more than once for the same spinner when it is loaded again into the
        /// visual tree; removing the handler before adding it keeps a single Spin handler.
        /// </summary>
        private void gridPropsSpinner_Loaded(object sender, RoutedEventArgs e)
        {
            // Spin is a plain event, which a template cannot hook; a loaded spinner hooks it once.
            ButtonSpinner spinner = sender as ButtonSpinner;
            spinner.Spin -= gridPropsSpinner_Spin;
            spinner.Spin += gridPropsSpinner_Spin;
        }

        /// <summary>
        /// Templates are built with FrameworkElementFactory, and the handlers added to the
        /// factories run on every element made from them, in every grid.
        /// </summary>
        private void CreateCellTemplates()
        {
            // Icon: the expand/collapse image of rows with details
            FrameworkElementFactory icon = new FrameworkElementFactory(typeof(System.Windows.Controls.Image));
            // Each binding reads a property of the row's TargetDisplayParameter, the cell's data
            // context; the image is fixed at 16 by 16.
            icon.SetBinding(System.Windows.Controls.Image.SourceProperty, new Binding("ToggleImage"));
            icon.SetBinding(UIElement.VisibilityProperty, new Binding("ToggleIconVisibility"));
            icon.SetBinding(FrameworkElement.HorizontalAlignmentProperty, new Binding("IconAlignment"));
            icon.SetValue(FrameworkElement.WidthProperty, 16d);
            icon.SetValue(FrameworkElement.HeightProperty, 16d);
            m_IconCellTemplate = new DataTemplate { VisualTree = icon };

            FrameworkElementFactory description = new FrameworkElementFactory(typeof(TextBlock));
            description.SetBinding(TextBlock.TextProperty, new Binding("Description"));
            // The row's own Margin moves the description text, so rows can set their indent.
            description.SetBinding(FrameworkElement.MarginProperty, new Binding("Margin"));
            description.SetValue(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Center);
            m_DescriptionCellTemplate = new DataTemplate { VisualTree = description };

            // Text and double-click values: shown as text, edited in a text box
            FrameworkElementFactory text = new FrameworkElementFactory(typeof(TextBlock));
            // OneWay: the shown text never writes back to the row.
            text.SetBinding(TextBlock.TextProperty, new Binding("Value") { Mode = BindingMode.OneWay });
            text.SetValue(TextBlock.TextTrimmingProperty, TextTrimming.CharacterEllipsis);
            text.SetValue(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Center);
            DataTemplate textTemplate = new DataTemplate { VisualTree = text };

            FrameworkElementFactory textEdit = new FrameworkElementFactory(typeof(TextBox));
            // TwoWay: the edited text is written back into the row's Value.
            textEdit.SetBinding(TextBox.TextProperty, new Binding("Value") { Mode = BindingMode.TwoWay });
            // Read-only rows still open the text box in edit mode, but its text cannot be changed.
            textEdit.SetBinding(TextBoxBase.IsReadOnlyProperty, new Binding("IsReadOnly") { Mode = BindingMode.OneWay });
            DataTemplate textEditTemplate = new DataTemplate { VisualTree = textEdit };

            FrameworkElementFactory textArea = new FrameworkElementFactory(typeof(TextBlock));
            textArea.SetBinding(TextBlock.TextProperty, new Binding("Value") { Mode = BindingMode.OneWay });
            // Wraps rather than trims, unlike the single-line template above.
            textArea.SetValue(TextBlock.TextWrappingProperty, TextWrapping.Wrap);
            DataTemplate textAreaTemplate = new DataTemplate { VisualTree = textArea };

            // Multi-line values: Return makes a new line only with Shift or Ctrl held
            // (TextBoxMultiLine_*)
            FrameworkElementFactory textAreaEdit = new FrameworkElementFactory(typeof(TextBox));
            textAreaEdit.SetBinding(TextBox.TextProperty, new Binding("Value") { Mode = BindingMode.TwoWay });
            textAreaEdit.SetBinding(TextBoxBase.IsReadOnlyProperty, new Binding("IsReadOnly") { Mode = BindingMode.OneWay });
            textAreaEdit.SetValue(TextBox.TextWrappingProperty, TextWrapping.Wrap);
            textAreaEdit.SetValue(TextBoxBase.AcceptsReturnProperty, false);
            textAreaEdit.AddHandler(UIElement.KeyDownEvent, new KeyEventHandler(TextBoxMultiLine_KeyDown));
            textAreaEdit.AddHandler(UIElement.KeyUpEvent, new KeyEventHandler(TextBoxMultiLine_KeyUp));
            textAreaEdit.AddHandler(UIElement.MouseRightButtonUpEvent, new MouseButtonEventHandler(TextBoxMultiLine_MouseRightButtonUp));
            // PreviewExecuted runs before the text box carries out a command such as paste.
            textAreaEdit.AddHandler(CommandManager.PreviewExecutedEvent, new ExecutedRoutedEventHandler(TextBoxMultiLine_PreviewExecuted));
            textAreaEdit.AddHandler(TextBoxBase.TextChangedEvent, new TextChangedEventHandler(TextBoxMultiLine_TextChanged));
            DataTemplate textAreaEditTemplate = new DataTemplate { VisualTree = textAreaEdit };

            // Combo values; the "Used" rows get a check box instead (gridPropsUsedCheckBox_*)
            FrameworkElementFactory combo = new FrameworkElementFactory(typeof(ComboBox));
            // The items come from the row's ComboValues; SelectedItem is OneWay, so a user's
            // choice reaches the row only through gridPropsCombo_SelectionChanged.
            combo.SetBinding(ItemsControl.ItemsSourceProperty, new Binding("ComboValues"));
            combo.SetBinding(Selector.SelectedItemProperty, new Binding("Value") { Mode = BindingMode.OneWay });
            // Rows that are not writable show a disabled combo.
            combo.SetBinding(UIElement.IsEnabledProperty, new Binding("IsWritable"));
            combo.AddHandler(Selector.SelectionChangedEvent, new SelectionChangedEventHandler(gridPropsCombo_SelectionChanged));
            DataTemplate comboCellTemplate = new DataTemplate { VisualTree = combo };

            FrameworkElementFactory usedCheckBox = new FrameworkElementFactory(typeof(CheckBox));
            // OneWay as well: checking or unchecking reaches the row only through the Checked and
            // Unchecked handlers.
            usedCheckBox.SetBinding(ToggleButton.IsCheckedProperty, new Binding("Value") { Mode = BindingMode.OneWay });
            usedCheckBox.SetBinding(UIElement.IsEnabledProperty, new Binding("IsWritable"));
            usedCheckBox.SetValue(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Center);
            usedCheckBox.AddHandler(ToggleButton.CheckedEvent, new RoutedEventHandler(gridPropsUsedCheckBox_Checked));
            usedCheckBox.AddHandler(ToggleButton.UncheckedEvent, new RoutedEventHandler(gridPropsUsedCheckBox_Unchecked));
            DataTemplate usedCheckBoxCellTemplate = new DataTemplate { VisualTree = usedCheckBox };

            // The name "comboOrCheck" is the target the trigger setter below uses to swap its
            // template.
            FrameworkElementFactory comboOrCheck = new FrameworkElementFactory(typeof(ContentControl), "comboOrCheck");
            // An empty Binding passes the row itself as content, so the inner combo or check box
            // binds to the row's properties.
            comboOrCheck.SetBinding(ContentControl.ContentProperty, new Binding());
            comboOrCheck.SetValue(ContentControl.ContentTemplateProperty, comboCellTemplate);
            // The wrapper takes no focus; focus goes to the combo or check box inside it.
            comboOrCheck.SetValue(UIElement.FocusableProperty, false);
            // A combo's own selection is not a selection of a grid row: it stops here
            comboOrCheck.AddHandler(Selector.SelectionChangedEvent, new SelectionChangedEventHandler((sender, e) => e.Handled = true));
            DataTemplate comboTemplate = new DataTemplate { VisualTree = comboOrCheck };
            // Example: the option row Init28 makes is a Combo row with PropertyName Used and the
            // items "True" and "False", so it shows as a check box.
            DataTrigger usedRow = new DataTrigger { Binding = new Binding("PropertyName"), Value = TargetDisplayParameter.PropertyNames.Used };
            usedRow.Setters.Add(new Setter(ContentControl.ContentTemplateProperty, usedCheckBoxCellTemplate, "comboOrCheck"));
            comboTemplate.Triggers.Add(usedRow);

            // Spinner values: each spin sends "++" or "--" (gridPropsSpinner_Spin)
            FrameworkElementFactory spinner = new FrameworkElementFactory(typeof(ButtonSpinner));
            // The spinner shows the value as its content; the value changes only through the spin
            // handler.
            spinner.SetBinding(ContentControl.ContentProperty, new Binding("Value") { Mode = BindingMode.OneWay });
            spinner.SetBinding(UIElement.IsEnabledProperty, new Binding("IsWritable"));
            spinner.AddHandler(FrameworkElement.LoadedEvent, new RoutedEventHandler(gridPropsSpinner_Loaded));
            DataTemplate spinnerTemplate = new DataTemplate { VisualTree = spinner };

            // Combo and spinner use the same template for showing and for editing, so they work
            // without entering edit mode; only the text types swap a TextBlock for a TextBox.
            m_ValueCellTemplateSelector = new TargetDisplayParameterTemplateSelector
            {
                TextBoxTemplate = textTemplate,
                TextAreaTemplate = textAreaTemplate,
                ComboBoxTemplate = comboTemplate,
                ButtonSpinnerTemplate = spinnerTemplate
            };
            m_ValueEditingTemplateSelector = new TargetDisplayParameterTemplateSelector
            {
                TextBoxTemplate = textEditTemplate,
                TextAreaTemplate = textAreaEditTemplate,
                ComboBoxTemplate = comboTemplate,
                ButtonSpinnerTemplate = spinnerTemplate
            };

            // Nested grid of the rows of a row's Details (set up in gridProperties_LoadingRowDetails)
            FrameworkElementFactory details = new FrameworkElementFactory(typeof(DataGrid));
            // The 12-pixel left margin sets the nested grid in from its parent row.
            details.SetValue(FrameworkElement.MarginProperty, new Thickness(12, 0, 0, 0));
            details.SetValue(FrameworkElement.HorizontalAlignmentProperty, HorizontalAlignment.Left);
            m_DetailsTemplate = new DataTemplate { VisualTree = details };
        }

        #endregion

        #region Lifecycle

        /// <summary>
        /// Builds the option tree for the 2.8-inch model, as Init43 does for the 4.3-inch one.
        /// The rows are those ResetSelectedValue28 resets; the list orders follow the TFT28
        /// working mode and menu language mappings.
        /// </summary>
        public void Init28(MainWindow parent, Forms.PictureBox picture, bool prependMainOptions, string sectionPrefix)
        {
            m_Parent = parent;
            m_Picture = picture;
            // Graphics.FromImage needs an image, so picture must already hold one when Init28 is
            // called.
            m_Graphics = System.Drawing.Graphics.FromImage(picture.Image);
            m_fileSectionPrefix = sectionPrefix;
            // Only the hidden lift states are emptied here; rows already in the grid list stay,
            // and the option row below is added after them.
            if (m_HiddenLiftStates != null)
            {
                m_HiddenLiftStates.Clear();
            }

            // When false, the mode, the options and the option row are left as they are.
            if (prependMainOptions)
            {
                // Default mode: no rotation and style 0.
                m_Mode = new DisplayMode();
                m_Mode.LCDRotation = StandardRotations._0deg;

                m_Mode.ID_Style = LAYOUT_STYLE.Style0;

                // Defaults used until Load reads the options section of a project file.
                m_MainOptions = new DisplayOptions();
                m_MainOptions.WorkingMode = WorkingModes.PROTOCOL_DEMO;
                m_MainOptions.TargetLanguage = TargetLanguages.En;
                m_MainOptions.TargetLanguage2 = TargetLanguages.Off;
                m_MainOptions.MenuLanguage = TargetLanguages.En;
                m_MainOptions.ContactType = ContactTypes.NormallyOpened;
                m_MainOptions.Gong.GongType = GongTypes.TYPE0;
                m_MainOptions.Gong.GongVolume = 3;
                m_MainOptions.SynthVolume = 2;
                m_MainOptions.PhasingFloor = 0;
                m_MainOptions.DisplayLight.AutoTurnOff_Seconds = 60;
                m_MainOptions.DisplayLight.Light_Level = 100;
                m_MainOptions.StandByLevel = 0;
                m_MainOptions.AntiBounceTime = 1;

                // Capacity 10; eight rows are added below.
                List<TargetDisplayParameter> genralOptsGr = new List<TargetDisplayParameter>(10);

                // Each row names the options field it edits, its PropertyName and its type, and
                // edits m_MainOptions; the trailing strings are the combo items, here fourteen
                // working modes.
                genralOptsGr.Add(new TargetDisplayParameter(-1/*HidLift*/, "WorkingMode.Mode",
                                                            false, false,
                                                            TargetDisplayParameter.PropertyNames.WorkingMode,
                                                            TargetDisplayParameter.PropertyTypes.Combo,
                                                            false,
                                                            m_MainOptions, null, null,
                                                            "Demo", "1PPF", "Binary", "Inverse Binary", "Gray", "BCD", "7 SEGS", "VEGA Serial", "RS485 1", "RS485 2", "CAN 1", "CAN 2", "CAN 3", "CAN 4"));

                genralOptsGr.Add(new TargetDisplayParameter(-1/*HidLift*/, "Options.MenuLanguage",
                                                            false, false,
                                                            TargetDisplayParameter.PropertyNames.MenuLanguage,
                                                            TargetDisplayParameter.PropertyTypes.Combo,
                                                            false,
                                                            m_MainOptions, null, null, "En", "It", "De", "Fr", "Es", "Pt"));

                // The split gives four strings: the "{ValidRange:}" marker and the numbers 0, 600
                // and 1.
                genralOptsGr.Add(new TargetDisplayParameter(-1/*HidLift*/, "Options.AutoTurnOffLcdBacklightMinutes",
                                                            false, false,
                                                            TargetDisplayParameter.PropertyNames.AutoTurnOff,
                                                            TargetDisplayParameter.PropertyTypes.Text,
                                                            false,
                                                            m_MainOptions, null, null, "{ValidRange:}|0|600|1".Split('|')));

                // Marker and the numbers 10, 100 and 10; the default Light_Level set above is 100.
                genralOptsGr.Add(new TargetDisplayParameter(-1/*HidLift*/, "DisplayLight.Level",
                                                            false, false,
                                                            TargetDisplayParameter.PropertyNames.LightLevel,
                                                            TargetDisplayParameter.PropertyTypes.Spinner,
                                                            false,
                                                            m_MainOptions, null, null, "{ValidRange:}|10|100|10".Split('|')));

                // Marker and the numbers 0, 100 and 10; the default StandByLevel is 0.
                genralOptsGr.Add(new TargetDisplayParameter(-1/*HidLift*/, "DisplayLight.StandByLevel",
                                                            false, false,
                                                            TargetDisplayParameter.PropertyNames.StandByLevel,
                                                            TargetDisplayParameter.PropertyTypes.Spinner,
                                                            false,
                                                            m_MainOptions, null, null, "{ValidRange:}|0|100|10".Split('|')));

                genralOptsGr.Add(new TargetDisplayParameter(-1/*HidLift*/, "Gong.Type",
                                                            false, false,
                                                            TargetDisplayParameter.PropertyNames.GongType,
                                                            TargetDisplayParameter.PropertyTypes.Combo,
                                                            false,
                                                            m_MainOptions, null, null, "Type 0", "Type 1", "Type 2"));

                // Marker and the numbers 0, 5 and 1; the default GongVolume is 3.
                genralOptsGr.Add(new TargetDisplayParameter(-1/*HidLift*/, "Gong.Volume",
                                                            false, false,
                                                            TargetDisplayParameter.PropertyNames.GongVolume,
                                                            TargetDisplayParameter.PropertyTypes.Spinner,
                                                            false,
                                                            m_MainOptions, null, null, "{ValidRange:}|0|5|1".Split('|')));

                // Marker and the numbers 0, 10 and 1; the default AntiBounceTime is 1.
                genralOptsGr.Add(new TargetDisplayParameter(-1/*HidLift*/, "Options.AntiBounceTime",
                                                            false, false,
                                                            TargetDisplayParameter.PropertyNames.AntiBounceTime,
                                                            TargetDisplayParameter.PropertyTypes.Spinner,
                                                            false,
                                                            m_MainOptions, null, null, "{ValidRange:}|0|10|1".Split('|')));

                // Parent row of the options: a Used combo with "True" and "False", which the cell
                // template shows as a check box, with the eight rows above passed as the rows
                // under it.
                TargetDisplayParameter optionsNid = new TargetDisplayParameter(-1/*HidLift*/, "TargetDisplayOptions",
                                                                               false, false,
                                                                               TargetDisplayParameter.PropertyNames.Used,
                                                                               TargetDisplayParameter.PropertyTypes.Combo,
                                                                               true,
                                                                               m_MainOptions, genralOptsGr, null, "True", "False");

                // When this row raises ValueChanged, the same m_SomeValueChanged step runs that
                // the double-click editors run after a change.
                optionsNid.ValueChanged += par => m_SomeValueChanged(par);

                m_TargetDisplayParameters.Add(optionsNid);
            }

            // Set once; later Init28 calls keep the binding, and the ObservableCollection tells
            // the grid of added and removed rows.
            if (gridProperties.ItemsSource == null)
                gridProperties.ItemsSource = m_TargetDisplayParameters;

            // Lines the header columns up with the grid columns.
            FitGridsWidth();
        }

        /// <summary>
        /// Empties the screen: fields, rows and selections. The mode and the options stay, since
        /// Init28/43/70 make them anew only when asked to.
        /// </summary>
        public void Clear()
        {
            // Selections go first so nothing points at a field that is about to be dropped.
            m_SelectedRect = null;
            m_AnimatingRect = null;
            m_SelectedParameter = null;
            m_LastClickedRow = null;

            m_BackGround = null;
            m_SelectedBackGround = null;
            m_DefaultUserBkGndImage = null;
            m_SplashScreen = null;
            m_ScreenSaver = null;
            m_LiftDir = null;
            // A play list still showing would go on drawing on the picture
            if (m_PlayList != null)
                m_PlayList.Stop();
            m_PlayList = null;

            // The grid is bound to this collection, so its rows empty at once.
            m_TargetDisplayParameters.Clear();
            m_DisplayRects.Clear();
            m_StandardImageRects.Clear();
            m_StandardTextRects.Clear();
            m_CustomImageRects.Clear();
            m_CustomTextRects.Clear();
            m_CustomAnimationRects.Clear();
            m_LiftStates.Clear();
            m_HiddenLiftStates.Clear();

            // The base image holds a GDI bitmap; it is disposed before the reference is dropped.
            if (m_BaseImage != null)
                m_BaseImage.Dispose();
            m_BaseImage = null;
            m_BaseImageExcluded.Clear();
        }

        /// <summary>
        /// Writes the screen into the project file: the mode and options sections (main screen
        /// only), then the section of every field. A temporary file keeps only what each field
        /// writes for a temporary backup.
        /// </summary>
        public void Save(TextWriter f, string strPath, bool tempFile, string screenName, bool forceBmpExt, bool forcePngExt)
        {
            // A temporary file holds no mode or options sections.
            if (!tempFile)
            {
                // Except on the 7-inch model, the working mode is copied into the mode before it
                // is saved, and Load copies it back. With Resolution "TFT43P" the copy happens;
                // with "TFT70P" it does not.
                if (m_Mode != null && m_MainOptions != null && Properties.Settings.Default.Resolution != "TFT70P")
                    m_Mode.WorkingMode43 = m_MainOptions.WorkingMode;
                // The mode section is written before the options section.
                if (m_Mode != null)
                    m_Mode.Save(ref f, strPath);
                if (m_MainOptions != null)
                    m_MainOptions.Save(ref f, strPath);
            }

            // The order of m_DisplayRects is the order of the field sections in the file.
            foreach (DisplayRect rect in m_DisplayRects)
            {
                if (tempFile)
                    rect.SaveTempFile(ref f);
                else
                    rect.Save(ref f, strPath, forceBmpExt, forcePngExt);
            }
        }

        /// <summary>
        /// Reads the screen back from a project file. The custom fields the file holds are made
        /// first, so that they read their own sections like every other field.
        /// </summary>
        public void Load(StringBuilder sb, string strPath, bool tempFile, ParametersGroup mainScreenGroup, string screenName)
        {
            if (!tempFile)
            {
                // Mode and options are read before the copy below, so on models other than 7
                // inches the working mode in the mode section replaces the one read with the
                // options.
                if (m_Mode != null)
                    m_Mode.Load(sb, strPath);
                if (m_MainOptions != null)
                    m_MainOptions.Load(sb, strPath);
                if (m_Mode != null && m_MainOptions != null && Properties.Settings.Default.Resolution != "TFT70P")
                    m_MainOptions.WorkingMode = m_Mode.WorkingMode43;

                // Up to ten of each custom kind, indexes 0 to 9. With an empty prefix and i = 3,
                // the image section looked up is "[RGB565.CustomImage3]"; when found, the field is
                // made so that the loop below loads it.
                for (int i = 0; i < 10; i++)
                {
                    if (Global.ReadProjectFileSection(sb, string.Format("[RGB565.{0}CustomImage{1}]", m_fileSectionPrefix, i)) != null)
                        CreateCustomImageRect(i);
                    if (Global.ReadProjectFileSection(sb, string.Format("[RGB565.{0}CustomAnimation{1}]", m_fileSectionPrefix, i)) != null)
                        CreateCustomAnimatedImageRect(i);
                    if (Global.ReadProjectFileSection(sb, string.Format("[RGB565.{0}CustomMessage{1}]", m_fileSectionPrefix, i)) != null)
                        CreateCustomTextRect(i);
                }
            }

            // Every field reads its own section; in a temporary file the custom fields must
            // already exist, since none are made for it.
            foreach (DisplayRect rect in m_DisplayRects)
            {
                if (tempFile)
                    rect.LoadTempFile(sb);
                else
                    rect.Load(sb, strPath);
            }

            // Show the loaded values in every row
            foreach (TargetDisplayParameter par in m_TargetDisplayParameters)
            {
                // Only rows tied to an options group have their detail rows refreshed; every top
                // row gets its description refreshed.
                if (par.RelatedOptionsGroup != null && par.Details != null)
                    par.Details.ForEach(p => p.Value = "{REFRESH}");
                par.Description = "{REFRESH}";
            }
            // Done after all rows are marked, so the grid is refreshed once.
            RefreshGridItems();
        }

        /// <summary>
        /// Writes the screen's part of configN.ini: the section of every field, with the images
        /// named relative to imagesPath.
        /// </summary>
        public void WriteConfigFile(ref TextWriter f, string imagesPath, string screenName)
        {
            // The first type test that matches wins, so a field whose type passes more than one
            // test writes only through the earliest; a field matching none writes nothing.
            foreach (DisplayRect rect in m_DisplayRects)
            {
                if (rect is GenericImage)
                    (rect as GenericImage).WriteConfig(ref f, imagesPath);
                else if (rect is GenericText)
                    (rect as GenericText).WriteConfig(ref f, imagesPath);
                else if (rect is LiftDir)
                    (rect as LiftDir).WriteConfig(ref f, imagesPath);
                else if (rect is LiftState)
                    (rect as LiftState).WriteConfig(ref f, imagesPath);
                else if (rect is GenericAnimation)
                    (rect as GenericAnimation).WriteConfig(ref f, imagesPath);
                else if (rect is BackgroundDisplayRect)
                    (rect as BackgroundDisplayRect).WriteConfig(ref f, imagesPath);
                else if (rect is DefaultUserBkGndImage)
                    (rect as DefaultUserBkGndImage).WriteConfig(ref f, imagesPath);
                else if (rect is SplashScreenImage)
                    (rect as SplashScreenImage).WriteConfig(ref f, imagesPath);
                else if (rect is ScreenSaver)
                    (rect as ScreenSaver).WriteConfig(ref f, imagesPath);
            }
        }

        public void UpdateStrings()
        {
            // Header texts come from Global.Strings; the rows then refresh their descriptions.
            txbPropsDescriptionHeader.Text = Global.Strings("Description");
            txbPropsValueHeader.Text = Global.Strings("Value");

            foreach (TargetDisplayParameter par in m_TargetDisplayParameters)
                RefreshDescriptions(par);
        }

        /// <summary>
        /// Recurses through Details, so rows at every nesting depth refresh; rows with null Details
        /// end the recursion.
        /// </summary>
        private void RefreshDescriptions(TargetDisplayParameter par)
        {
            par.Description = "{REFRESH}";
            if (par.Details != null)
                par.Details.ForEach(p => RefreshDescriptions(p));
        }

        #endregion

        #region Drawing

        /// <summary>
        /// Draws the whole screen on the picture.
        /// </summary>
        public void DrawDisplay()
        {
            // With no picture or no image nothing is drawn.
            if (!SynchGraphics())
                return;

            // A null list excludes nothing.
            PaintDisplay(null);
            // The screen may have changed since BaseImage was drawn: RefreshDisplay draws it anew
            m_BaseImageExcluded.Clear();
            // Invalidate only asks the picture box to repaint from its image later.
            m_Picture.Invalidate();
        }

        public void DrawDisplayWithout(DisplayRect rect)
        {
            // Wraps one rect in a list; RefreshDisplay(rect) builds the same one-element list, so
            // the two calls compare as equal.
            DrawDisplayWithout(new List<DisplayRect> { rect });
        }

        /// <summary>
        /// Draws the screen without the given rects and keeps that picture as BaseImage, the
        /// ground on which they are drawn while they move or animate.
        /// </summary>
        public void DrawDisplayWithout(List<DisplayRect> rects)
        {
            if (!SynchGraphics())
                return;

            // Rects excluded from the paint are left out of the base image and drawn over it
            // later.
            PaintDisplay(rects);
            if (m_BaseImage != null)
                m_BaseImage.Dispose();
            // Copies the picture's current image, including the ruler area, into a new bitmap; the
            // old one is disposed first.
            m_BaseImage = new DrawingBitmap(m_Picture.Image);
            // A copy of the list, so later changes to the caller's list do not change the
            // comparison in RefreshDisplay.
            m_BaseImageExcluded = new List<DisplayRect>(rects);
            m_Picture.Invalidate();
        }

        public void RefreshDisplay(DisplayRect rect)
        {
            RefreshDisplay(new List<DisplayRect> { rect });
        }

        /// <summary>
        /// Redraws only the given rects, over the screen drawn without them.
        /// </summary>
        public void RefreshDisplay(List<DisplayRect> rects)
        {
            if (!SynchGraphics())
                return;

            // First call with [A]: no base image, so one is drawn without A. A second call with
            // [A] reuses it; a call with [B], or after DrawDisplay cleared the list, draws the
            // base again.
            if (m_BaseImage == null || !m_BaseImageExcluded.SequenceEqual(rects))
                DrawDisplayWithout(rects);

            // The base image already holds the ruler offset, so it is drawn with no transform; the
            // translation applies only to the rects drawn over it.
            System.Drawing.Graphics gr = m_Graphics;
            gr.ResetTransform();
            gr.DrawImage(m_BaseImage, 0, 0, m_BaseImage.Width, m_BaseImage.Height);
            if (LordaLia.Drawing.DisplayRects.Initialization.EnableMillimiteredRulers)
                gr.TranslateTransform(Global.RulerSize, Global.RulerSize);
            foreach (DisplayRect rect in rects)
            {
                // Null and unused rects in the list are skipped.
                if (rect != null && rect.Used)
                    DrawRect(gr, rect, VisibleBackground);
            }
            // Reset so the next drawing step starts without the ruler translation.
            gr.ResetTransform();
            m_Picture.Invalidate();
        }

        /// <summary>
        /// Picture of the screen as it shows at the floor of item: the floor texts of that floor
        /// and its background image (imageIndex, else the floor's own), sized for the preview
        /// window.
        /// </summary>
        public DrawingBitmap GetDisplayThumbnail(FloorTableItem item, int? imageIndex, WndPreviewImage wnd)
        {
            // A separate bitmap at the target resolution, drawn without rulers and without
            // touching the preview picture.
            DrawingBitmap display = new DrawingBitmap(Global.TargetDisplayResolution.Width, Global.TargetDisplayResolution.Height);
            System.Drawing.Graphics gr = System.Drawing.Graphics.FromImage(display);
            gr.Clear(DrawingColor.Black);

            // Unlike VisibleBackground, the user background is preferred here over the selected
            // one; the cast gives both branches of ?: the same type.
            BackgroundImageDisplayRect bg = m_BackGround != null ? (BackgroundImageDisplayRect)m_BackGround : m_SelectedBackGround;
            if (bg != null && bg.Used)
            {
                // An explicit imageIndex takes the place of the floor's own image index.
                int idx = imageIndex.HasValue ? imageIndex.Value : item.FloorImageIndex;
                short selectedImage = bg.SelectedImage;
                // A plain colour background is filled first, and its image is drawn over the
                // colour.
                if (bg is BackgroundDisplayRect)
                    gr.FillRectangle(new System.Drawing.SolidBrush((bg as BackgroundDisplayRect).Color), bg.DisplayRect);
                // Out-of-range indexes keep the current image. With MinIdx 0 and MaxIdx 4, index 7
                // leaves SelectedImage as it is.
                if (idx >= bg.MinIdx && idx <= bg.MaxIdx)
                    bg.SelectedImage = (short)idx;
                bg.DrawOnBitmap(ref gr, StandardRotations._0deg);
                // The selected image goes back afterwards, so the editor's background selection is
                // not changed by the thumbnail.
                bg.SelectedImage = selectedImage;
            }

            foreach (DisplayRect rect in m_DisplayRects)
            {
                // Backgrounds were drawn above, and unused fields are left out.
                if (rect is BackgroundImageDisplayRect || !rect.Used)
                    continue;

                GenericText floorText = rect as GenericText;
                string previewText = null;
                // Floor text and floor description fields show the floor's text for the draw;
                // preview text 0 is kept to be put back.
                if (floorText != null && rect.ItemName == DisplayItem.FloorMessage)
                {
                    previewText = floorText.get_PreviewText(0);
                    floorText.set_PreviewText(0, item.FloorText);
                }
                else if (floorText != null && rect.ItemName == DisplayItem.FloorDecriptionMessage)
                {
                    previewText = floorText.get_PreviewText(0);
                    floorText.set_PreviewText(0, item.FloorDescription);
                }

                rect.DrawOnBitmap(ref gr, StandardRotations._0deg);

                // Puts the kept text back so the editor's preview keeps its own text.
                if (previewText != null)
                    floorText.set_PreviewText(0, previewText);
            }
            // The Graphics is released before the bitmap is scaled and disposed.
            gr.Dispose();

            // The Bitmap(Image, width, height) constructor scales the full-size picture to the
            // preview window's image size.
            DrawingBitmap thumbnail = new DrawingBitmap(display, wnd.ImageWidth, wnd.ImageHeight);
            display.Dispose();
            return thumbnail;
        }

        /// <summary>
        /// Makes every field width even, as the 16-bit images of the 4.3-inch model need.
        /// </summary>
        public void CheckWidthsAreWordAligned()
        {
            foreach (DisplayRect rect in m_DisplayRects)
            {
                // Example: a width of 101 becomes 102; heights are not changed, and fields are
                // only widened.
                if (rect.Width % 2 != 0)
                {
                    rect.SetDimensions(rect.Width + 1, rect.Height);
                    // The grid rows of that field show the new width.
                    RefreshSelectedRectGridItems(rect);
                }
            }
        }

        /// <summary>
        /// The background shown: the one selected in the grid, else the user background.
        /// </summary>
        private BackgroundImageDisplayRect VisibleBackground
        {
            get { return m_SelectedBackGround != null ? m_SelectedBackGround : m_BackGround; }
        }

        /// <summary>
        /// When the main window puts a new image in the picture, the reference no longer equals
        /// m_GraphicsImage and a Graphics on the new image is made.
        /// </summary>
        private bool SynchGraphics()
        {
            if (m_Picture == null || m_Picture.Image == null)
                return false;

            if (m_Graphics == null || m_GraphicsImage != m_Picture.Image)
            {
                m_Graphics = System.Drawing.Graphics.FromImage(m_Picture.Image);
                m_GraphicsImage = m_Picture.Image;
            }
            return true;
        }

        /// <summary>
        /// Draws the visible background and then every used field, in list order, except the
        /// excluded ones. With the rulers on, the screen is drawn 20 pixels right and down.
        /// </summary>
        private void PaintDisplay(List<DisplayRect> excluded)
        {
            System.Drawing.Graphics gr = m_Graphics;
            gr.ResetTransform();
            // Clear runs before the ruler translation and fills the whole image with black, ruler
            // area included.
            gr.Clear(DrawingColor.Black);
            if (LordaLia.Drawing.DisplayRects.Initialization.EnableMillimiteredRulers)
                gr.TranslateTransform(Global.RulerSize, Global.RulerSize);

            BackgroundImageDisplayRect bg = VisibleBackground;
            // An excluded background is left out of the base image like any other excluded rect.
            if (bg != null && bg.Used && (excluded == null || !excluded.Contains(bg)))
            {
                // The colour fill uses ViewRect here, while GetDisplayThumbnail fills DisplayRect.
                if (bg is BackgroundDisplayRect)
                    gr.FillRectangle(new System.Drawing.SolidBrush((bg as BackgroundDisplayRect).Color), bg.ViewRect);
                bg.Draw(ref gr, StandardRotations._0deg);
            }

            foreach (DisplayRect rect in m_DisplayRects)
            {
                // Background fields in the list are skipped, so only the visible background
                // appears even when more than one is used.
                if (rect is BackgroundImageDisplayRect || !rect.Used)
                    continue;
                if (excluded != null && excluded.Contains(rect))
                    continue;
                // The visible background is passed on so animated fields can draw with it.
                DrawRect(gr, rect, bg);
            }
            gr.ResetTransform();
        }

        /// <summary>
        /// Animated fields draw with the background; every other field uses DrawFor43Inches, with
        /// the last argument true only when Resolution is "TFT28P".
        /// </summary>
        public void DrawRect(System.Drawing.Graphics gr, DisplayRect rect, BackgroundImageDisplayRect bg)
        {
            AnimatedImageDisplayRect animated = rect as AnimatedImageDisplayRect;
            if (animated != null)
                animated.Draw(gr, StandardRotations._0deg, bg);
            else
                rect.DrawFor43Inches(ref gr, StandardRotations._0deg, Properties.Settings.Default.Resolution == "TFT28P");
        }

        #endregion

        #region Messages

        /// <summary>
        /// Shows the texts of floor floorIndex of the floor table in the floor fields set to that
        /// floor.
        /// </summary>
        public void UpdateFloorMessages(int floorIndex)
        {
            foreach (DisplayRect rect in m_DisplayRects)
            {
                GenericText floorText = rect as GenericText;
                // A field's Tag holds the floor it shows; fields of other floors are skipped.
                if (floorText == null || floorText.Tag != floorIndex)
                    continue;

                // Floor index must be valid in the floor table; only fields whose Tag equals it
                // get this far.
                if (rect.ItemName == DisplayItem.FloorMessage)
                    floorText.set_PreviewText(0, Global.FloorTable.Items[floorIndex].FloorText);
                else if (rect.ItemName == DisplayItem.FloorDecriptionMessage)
                    floorText.set_PreviewText(0, Global.FloorTable.Items[floorIndex].FloorDescription);
                else
                    continue;

                RefreshSelectedRectGridItems(rect);
            }
        }

        /// <summary>
        /// After a floor text or description of item changed: the fields of that kind showing
        /// that floor take the new text, and the fields are fitted to their text. Returns the
        /// field's rect as it was before, for the undo step.
        /// </summary>
        public DrawingRectangle AdjustFloorRectToTextAndFont(FloorTableItem item, DisplayItem floorMessage)
        {
            // Stays Empty when the screen has no field of that kind.
            DrawingRectangle oldRect = DrawingRectangle.Empty;
            // IndexOf gives -1 when item is not in the floor table.
            int floorIndex = Global.FloorTable.Items.IndexOf(item);

            foreach (DisplayRect rect in m_DisplayRects)
            {
                GenericText floorText = rect as GenericText;
                if (floorText == null || rect.ItemName != floorMessage)
                    continue;

                // Overwritten at each matching field, so with more than one field of that kind the
                // rect of the last one in list order is returned.
                oldRect = rect.DisplayRect;
                // Only the field showing that floor takes the new text, but every field of the
                // kind is fitted again.
                if (floorText.Tag == floorIndex)
                    floorText.set_PreviewText(0, floorMessage == DisplayItem.FloorMessage ? item.FloorText : item.FloorDescription);
                AdjustTextRect(floorText);
                RefreshSelectedRectGridItems(rect);
            }
            return oldRect;
        }

        /// <summary>
        /// Fits the text field of par to its texts and font, unless its size is locked.
        /// </summary>
        public void AdjustRectToTextAndFont(TargetDisplayParameter par)
        {
            // Fields that are not text fields are left as they are.
            TextDisplayRect text = par.RelatedDisplayRect as TextDisplayRect;
            if (text == null)
                return;

            AdjustTextRect(text);
            RefreshSelectedRectGridItems(text);
        }

        private void AdjustTextRect(TextDisplayRect text)
        {
            if (text.PreventAutoSize)
                return;

            // The Graphics property makes the Graphics again if the picture's image has changed,
            // and is null before Init28.
            System.Drawing.Graphics gr = Graphics;
            if (gr == null)
                return;

            // The measure is taken at the view zoom
            System.Drawing.Size size = text.MeasureFor43Inches(ref gr, StandardRotations._0deg);
            // Dividing by ViewZoom turns the zoomed measure back into display pixels; when the
            // quotient has a fraction, Math.Ceiling rounds it up, e.g. 20.5 to 21, so the field is
            // never made smaller than the measure.
            text.SetDimensions((int)Math.Ceiling(size.Width / Global.ViewZoom), (int)Math.Ceiling(size.Height / Global.ViewZoom));
        }

        /// <summary>
        /// Gives lift state index the name name, as its message text reads.
        /// </summary>
        public void UpdateLiftStateFriendlyName(int index, string name)
        {
            // Every lift state with that index is renamed, not only the first.
            foreach (LiftState state in m_LiftStates)
            {
                if (state.Index != index)
                    continue;

                state.FriendlyName = name;
                // Only a top row tied to the state has its description refreshed.
                TargetDisplayParameter par = m_TargetDisplayParameters.FirstOrDefault(p => p.RelatedDisplayRect == state);
                if (par != null)
                    par.Description = "{REFRESH}";
            }
        }

        /// <summary>
        /// The lift state message index of the other screen takes text, and its lift state the
        /// same name.
        /// </summary>
        public void SynchOtherScreensStateMessage(int index, string text)
        {
            // Null when there is no parent window, and nothing is copied.
            ParametersGroup other = OtherScreen;
            if (other == null)
                return;

            foreach (DisplayRect rect in other.m_DisplayRects)
            {
                TextDisplayRect message = rect as TextDisplayRect;
                // Lift state message fields with too few preview texts for index are skipped.
                if (message == null || rect.ItemName != DisplayItem.LiftStateMessage || index >= message.PreviewTextCount)
                    continue;

                message.set_PreviewText(index, text);
                other.RefreshSelectedRectGridItems(rect);
            }
            // The other screen's lift states take the name; this screen's own are not changed
            // here.
            other.UpdateLiftStateFriendlyName(index, text);
        }

        /// <summary>
        /// The same field of the other screen takes text as text index (a weekday or month name
        /// when propertyName says so). Custom fields are the screen's own and are not copied.
        /// </summary>
        public void SynchOtherScreensTextMessage(DisplayRect rect, TargetDisplayParameter.PropertyNames propertyName, int index, string text)
        {
            ParametersGroup other = OtherScreen;
            if (other == null)
                return;

            // Only this screen's top row is checked; when no row points at rect, the text is
            // copied.
            TargetDisplayParameter par = m_TargetDisplayParameters.FirstOrDefault(p => p.RelatedDisplayRect == rect);
            if (par != null && par.IsCustom)
                return;

            foreach (DisplayRect otherRect in other.m_DisplayRects)
            {
                // Fields are matched by ItemName, so every field of that kind on the other screen
                // takes the text.
                if (otherRect.ItemName != rect.ItemName)
                    continue;

                // Weekday and month names go to date fields; for any other property name, or a
                // field that is not a date field, preview text index is set when the field has
                // that many texts.
                if (propertyName == TargetDisplayParameter.PropertyNames.WeekdaysText && otherRect is DateMsg)
                    (otherRect as DateMsg).set_WeekdayStrings(index, text);
                else if (propertyName == TargetDisplayParameter.PropertyNames.MonthsText && otherRect is DateMsg)
                    (otherRect as DateMsg).set_MonthStrings(index, text);
                else if (otherRect is TextDisplayRect && index < (otherRect as TextDisplayRect).PreviewTextCount)
                    (otherRect as TextDisplayRect).set_PreviewText(index, text);
                else
                    continue;

                other.RefreshSelectedRectGridItems(otherRect);
            }
        }

        private ParametersGroup OtherScreen
        {
            get
            {
                if (m_Parent == null)
                    return null;
                // The main screen gets the emergency screen; any other group gets the main screen.
                return this == m_Parent.groupMainScreen ? m_Parent.groupEmergencyScreen : m_Parent.groupMainScreen;
            }
        }

        #endregion

        #region Double-click properties

        /// <summary>
        /// Opens the editor the property of par needs (image or media file, font, colours, clock
        /// style) and records the change for undo.
        /// </summary>
        public void ChangeDoubleClickProperty(TargetDisplayParameter par, DataGridRow row)
        {
            // Null and read-only rows open no editor.
            if (par == null || par.IsReadOnly)
                return;

            // The main window is notified before the switch, even for property names that open no
            // dialog.
            if (m_Parent != null)
                m_Parent.IsOpeningDialogNotify();

            // Property names without a case here do nothing.
            switch (par.PropertyName)
            {
                case TargetDisplayParameter.PropertyNames.Image:
                    ChangeImage(par);
                    break;

                case TargetDisplayParameter.PropertyNames.MediaFile:
                    ChangeMediaFile(par);
                    break;

                case TargetDisplayParameter.PropertyNames.Font:
                    ChangeFont(par);
                    break;

                case TargetDisplayParameter.PropertyNames.FontColor:
                    ChangeFontColor(par);
                    break;

                case TargetDisplayParameter.PropertyNames.BackgroundColor:
                    ChangeBackgroundColor(par);
                    break;

                case TargetDisplayParameter.PropertyNames.AnalogueClockStyle:
                    ChangeAnalogueClockStyle(par);
                    break;
            }

            // The tooltip shows the row's value after the editor, whether or not the dialog was
            // cancelled.
            if (row != null && (par.PropertyName == TargetDisplayParameter.PropertyNames.Image || par.PropertyName == TargetDisplayParameter.PropertyNames.MediaFile))
                row.ToolTip = par.Value;
        }

        private void ChangeImage(TargetDisplayParameter par)
        {
            ImageDisplayRect image = par.RelatedDisplayRect as ImageDisplayRect;
            if (image == null)
                return;

            // Rows under a frame or static image list number the images of that list
            short slot = (short)par.Index;
            AnimatedImageDisplayRect animated = image as AnimatedImageDisplayRect;
            if (animated != null && par.Parent != null)
            {
                if (par.Parent.PropertyName == TargetDisplayParameter.PropertyNames.NumFramesUp)
                    slot = (short)animated.ImageIndexOfFrameUp(par.Index);
                else if (par.Parent.PropertyName == TargetDisplayParameter.PropertyNames.NumFramesDown)
                    slot = (short)animated.ImageIndexOfFrameDown(par.Index);
                else if (par.Parent.PropertyName == TargetDisplayParameter.PropertyNames.NumStaticImages)
                    slot = (short)animated.ImageIndexOfStaticImage(par.Index);
            }

            // The old path is read before the dialog so the undo step can bring it back.
            string oldValue = image.get_Image(slot);
            Forms.OpenFileDialog dlg = new Forms.OpenFileDialog();
            // A cancelled dialog leaves the image as it was and records no undo step.
            if (!image.SelectImage(ref dlg, slot))
                return;

            par.Value = "{REFRESH}";
            // Changing an image of the user background also runs m_BackgroundImagesChanged.
            if (image == m_BackGround)
                m_BackgroundImagesChanged();
            Global.AppMainWindow.UndoRedoBackupAction(par, oldValue);
            m_SomeValueChanged(par);
        }

        private void ChangeMediaFile(TargetDisplayParameter par)
        {
            PlayListDisplayRect playList = par.RelatedDisplayRect as PlayListDisplayRect;
            if (playList == null)
                return;

            Forms.OpenFileDialog dlg = new Forms.OpenFileDialog();
            // The dialog only accepts existing files and paths; the filter lists video types first
            // and then all files.
            dlg.CheckFileExists = true;
            dlg.CheckPathExists = true;
            dlg.Filter = "Video (*.avi; *.mp4; *.mpg; *.mpeg; *.wmv)|*.avi;*.mp4;*.mpg;*.mpeg;*.wmv|All files (*.*)|*.*";
            if (dlg.ShowDialog() != Forms.DialogResult.OK)
                return;

            // The old entry of the play list is read after the dialog and before the new value is
            // set, for the undo step.
            string oldValue = playList.PlayList[par.Index];
            par.Value = dlg.FileName;
            Global.AppMainWindow.UndoRedoBackupAction(par, oldValue);
        }

        private void ChangeFont(TargetDisplayParameter par)
        {
            TextDisplayRect text = par.RelatedDisplayRect as TextDisplayRect;
            if (text == null)
                return;

            // The font and the rect it is fitted to go back together on undo
            FontStyleAndRect oldValue = new FontStyleAndRect(text.FontStyle, text.DisplayRect);
            Forms.FontDialog dlg = new Forms.FontDialog();
            // A cancelled dialog changes nothing and records no undo step.
            if (!text.SelectFont(ref dlg, text.FontStyle.Unit))
                return;

            // The field is fitted to the new font before the row is refreshed, so the row shows
            // the new size.
            AdjustRectToTextAndFont(par);
            par.Value = "{REFRESH}";
            Global.AppMainWindow.UndoRedoBackupAction(par, oldValue);
            m_SomeValueChanged(par);
        }

        private void ChangeFontColor(TargetDisplayParameter par)
        {
            TextDisplayRect text = par.RelatedDisplayRect as TextDisplayRect;
            if (text == null)
                return;

            // The brush before the dialog, kept for the undo step.
            System.Drawing.SolidBrush oldValue = text.FontColor;
            Forms.ColorDialog dlg = new Forms.ColorDialog();
            if (!text.SelectFontColor(ref dlg))
                return;

            par.Value = "{REFRESH}";
            Global.AppMainWindow.UndoRedoBackupAction(par, oldValue);
            m_SomeValueChanged(par);
        }

        private void ChangeBackgroundColor(TargetDisplayParameter par)
        {
            BackgroundDisplayRect background = par.RelatedDisplayRect as BackgroundDisplayRect;
            if (background == null)
                return;

            // Color is a struct, so this is a copy that the dialog cannot change.
            DrawingColor oldValue = background.Color;
            if (!background.SelectColor(new Forms.ColorDialog()))
                return;

            par.Value = "{REFRESH}";
            Global.AppMainWindow.UndoRedoBackupAction(par, oldValue);
            m_SomeValueChanged(par);
        }

        /// <summary>
        /// Offers the built-in clock styles and the user's own, one folder each with small.png
        /// and big.png.
        /// </summary>
        private void ChangeAnalogueClockStyle(TargetDisplayParameter par)
        {
            List<WndSelectAnalogClock.AnalogClockThemeItem> styles = new List<WndSelectAnalogClock.AnalogClockThemeItem>();
            // Built-in styles come first, then the user's; a missing folder is skipped, and a name
            // found in both folders is listed twice.
            foreach (string stylesPath in new string[] { Global.DefaultAnalogueClockPath, Global.CustomAnalogueClockPath })
            {
                if (!Directory.Exists(stylesPath))
                    continue;
                foreach (string styleFolder in Directory.GetDirectories(stylesPath))
                {
                    // The image paths are put together without checking that the files exist.
                    styles.Add(new WndSelectAnalogClock.AnalogClockThemeItem(Path.Combine(styleFolder, "small.png"),
                                                                             Path.Combine(styleFolder, "big.png"),
                                                                             Path.GetFileName(styleFolder)));
                }
            }

            WndSelectAnalogClock wnd = new WndSelectAnalogClock();
            wnd.Owner = m_Parent;
            wnd.WindowStartupLocation = WindowStartupLocation.CenterOwner;
            // Null means the dialog was closed without choosing a style.
            string styleName = wnd.ShowDialog(styles);
            if (styleName == null)
                return;

            // The value setter records the previous style for undo
            par.IsEditingFromDataGrid = true;
            // The flag is on only around this assignment.
            par.Value = styleName;
            par.IsEditingFromDataGrid = false;
        }

        #endregion

        #region Export

        /// <summary>
        /// Counts the images the export writes, summed over the image fields.
        /// </summary>
        public int CountTotalImagesToExport()
        {
            int count = 0;
            foreach (DisplayRect rect in m_DisplayRects)
            {
                // The media files of the play list are not exported as images
                if (rect is ImageDisplayRect2 && !(rect is PlayListDisplayRect))
                    count += (rect as ImageDisplayRect2).ValidImagesCount;
            }
            return count;
        }

        public int CountTotalFontFilesToExport()
        {
            // One font file per text field.
            return m_DisplayRects.Count(rect => rect is TextDisplayRect);
        }

        /// <summary>
        /// Each image field writes its images into strPath, in the form the target model reads:
        /// 16-bit bitmaps for 2.8 and 4.3 inches (backgrounds sized to the display on 4.3), PNG
        /// for 7 inches.
        /// </summary>
        public void ExportImages(string strPath, StandardRotations rotation, TextLogger logger)
        {
            foreach (DisplayRect rect in m_DisplayRects)
            {
                ImageDisplayRect2 image = rect as ImageDisplayRect2;
                if (image == null)
                    continue;

                // Any Resolution other than "TFT28P" and "TFT43P", such as "TFT70P", takes the
                // default branch.
                switch (Properties.Settings.Default.Resolution)
                {
                    case "TFT28P":
                        image.ExportBitmapsFor28Inches(strPath, rotation, logger, false, true, false);
                        break;

                    case "TFT43P":
                        // On 4.3 inches backgrounds use their own export; other image fields use
                        // the common one.
                        if (image is BackgroundImageDisplayRect)
                            (image as BackgroundImageDisplayRect).ExportBitmapsFor43Inches(strPath, rotation, logger);
                        else
                            image.ExportBitmapsFor43Inches(strPath, rotation, logger, false, true, false);
                        break;

                    default:
                        image.ExportBitmaps(strPath, rotation, double.NaN, double.NaN, logger, true, false, false, false, true, false, true);
                        break;
                }
            }
        }

        /// <summary>
        /// Each text field writes its font into strPath: the font file itself for 2.8 inches, an
        /// .efnt made by the font generator otherwise.
        /// </summary>
        public void ExportFontFiles(string strPath, TextLogger logger)
        {
            foreach (DisplayRect rect in m_DisplayRects)
            {
                TextDisplayRect text = rect as TextDisplayRect;
                if (text == null)
                    continue;

                // Only "TFT28P" copies the font file itself; every other resolution writes an
                // .efnt.
                if (Properties.Settings.Default.Resolution == "TFT28P")
                    text.ExportTTF(strPath, logger);
                else
                    text.ExportEfnt(strPath, logger);
            }
        }

        /// <summary>
        /// The play list copies its media files into strPath.
        /// </summary>
        public void ExportPlayList(string strPath, StandardRotations rotation, TextLogger logger)
        {
            // A screen without a play list exports nothing here.
            if (m_PlayList != null)
                m_PlayList.ExportPlayList(strPath, logger);
        }

        #endregion
    }
}
