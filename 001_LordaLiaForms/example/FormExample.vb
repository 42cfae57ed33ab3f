' LordaLia.Forms example: one form using the library's combo, grid combo, preview form, text logger and message filter.
''' <summary>
''' Fills itself on Shown, logging each step through TextLogger into the text box and the status
''' strip.
''' </summary>
Public Class FormExample
    Inherits Form

    Private WithEvents cmbArrows As New ComboImage
    Private WithEvents btnPreview As New Button
    Private WithEvents gridFloors As New DataGridView
    Private txtLog As New TextBox
    Private statusStrip As New StatusStrip
    Private progressBar As New ToolStripProgressBar
    Private statusLabel As New ToolStripStatusLabel

    Private m_Logger As New TextLogger
    Private WithEvents m_Preview As FormPreviewImage = Nothing
    Private m_PreviewImage As Bitmap = Nothing
    ' Hover repeats while the mouse moves over one item; only a change of item is logged.
    Private m_LastHoverIndex As Integer = -1

    <STAThread()>
    Public Shared Sub Main()
        Application.EnableVisualStyles()
        ' The filter sees every message of the application before its window does.
        Application.AddMessageFilter(New MessageFilter())
        Application.Run(New FormExample())
    End Sub

    Sub New()
        Me.Text = "LordaLia.Forms example"
        Me.ClientSize = New Size(500, 400)

        cmbArrows.SetBounds(10, 10, 200, 40)
        cmbArrows.DropDownStyle = ComboBoxStyle.DropDownList
        ' Rows of 32 px fit the 32 px images: ComboImage places its rows for that height.
        cmbArrows.ItemHeight = 32
        cmbArrows.ImageList.ImageSize = New Size(32, 32)

        btnPreview.SetBounds(220, 10, 120, 25)
        btnPreview.Text = "Preview"

        gridFloors.SetBounds(10, 55, 480, 130)
        gridFloors.AllowUserToAddRows = False

        txtLog.SetBounds(10, 195, 480, 170)
        txtLog.Multiline = True
        txtLog.ReadOnly = True
        txtLog.ScrollBars = ScrollBars.Vertical

        statusStrip.Items.Add(progressBar)
        statusStrip.Items.Add(statusLabel)
        Me.Controls.AddRange(New Control() {cmbArrows, btnPreview, gridFloors, txtLog, statusStrip})

        m_Logger.SetLogTextBox(txtLog)
        m_Logger.SetLogProgressBar(progressBar)
        m_Logger.SetLogStatusLabel(statusLabel)
    End Sub

    Private Sub FormExample_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        m_Logger.Init(3)

        cmbArrows.ImageList.Images.Add(DrawArrow(True, Color.Green))
        cmbArrows.ImageList.Images.Add(DrawArrow(False, Color.Red))
        cmbArrows.Items.Add(New ComboBoxIconItem With {.Text = "Up", .ImageIndex = 0})
        cmbArrows.Items.Add(New ComboBoxIconItem With {.Text = "Down", .ImageIndex = 1})
        cmbArrows.Items.Add(New ComboBoxIconItem With {.Text = "No arrow"})
        cmbArrows.SelectedIndex = 0
        m_Logger.IncrementProgress()
        m_Logger.Log("ComboImage: " & cmbArrows.Items.Count & " items, " & cmbArrows.ImageList.Images.Count & " images")

        gridFloors.Columns.Add("Floor", "Floor")
        Dim colArrow As New DataGridViewComboBoxColumn
        colArrow.HeaderText = "Arrow"
        colArrow.CellTemplate = New HoverComboBoxCell
        colArrow.Items.AddRange("Up", "Down", "None")
        gridFloors.Columns.Add(colArrow)
        For floor = 0 To 3
            gridFloors.Rows.Add(floor.ToString(), If(floor = 3, "Down", "Up"))
        Next
        m_Logger.IncrementProgress()
        m_Logger.Log("Grid: " & gridFloors.Rows.Count & " floors")

        m_PreviewImage = DrawDisplay()
        m_Logger.IncrementProgress()
        m_Logger.Log("Preview image: " & m_PreviewImage.Width & "x" & m_PreviewImage.Height, 3, True)
        m_Logger.EndLog()
    End Sub

    Private Sub gridFloors_EditingControlShowing(sender As Object, e As DataGridViewEditingControlShowingEventArgs) Handles gridFloors.EditingControlShowing
        ' The grid reuses its editing control, so the handler is removed before it is added.
        Dim combo = TryCast(e.Control, CustomDataGridComboBox)
        If combo Is Nothing Then
            Exit Sub
        End If
        RemoveHandler combo.Hover, AddressOf GridCombo_Hover
        AddHandler combo.Hover, AddressOf GridCombo_Hover
    End Sub

    Private Sub GridCombo_Hover(sender As Object, e As HoverEventArgs)
        Dim combo = CType(sender, CustomDataGridComboBox)
        If e.itemIndex < 0 Or e.itemIndex = m_LastHoverIndex Then
            Exit Sub
        End If
        m_LastHoverIndex = e.itemIndex
        m_Logger.Log("Grid combo hover: " & combo.Items(e.itemIndex).ToString())
    End Sub

    Private Sub btnPreview_Click(sender As Object, e As EventArgs) Handles btnPreview.Click
        ' The button shows the preview, and a second click fades it out.
        If m_Preview IsNot Nothing AndAlso m_Preview.Visible Then
            m_Preview.HideSlow()
            Exit Sub
        End If
        If m_Preview Is Nothing Then
            m_Preview = New FormPreviewImage(m_PreviewImage.Width, m_PreviewImage.Height)
            m_Preview.SetFormParent(Me)
            m_Preview.BackgroundImage = m_PreviewImage
        End If
        m_Preview.SetOpacity(0.9)
        m_Preview.Show(Me)
    End Sub

    Private Sub m_Preview_MouseMoveAt(x_offset As Integer, y_offset As Integer) Handles m_Preview.MouseMoveAt
        m_Logger.Log("Preview drag by " & x_offset & ", " & y_offset)
    End Sub

    Private Sub m_Preview_MouseMoveAndLButtonDownAt(x As Integer, y As Integer) Handles m_Preview.MouseMoveAndLButtonDownAt
        m_Logger.Log("Preview mouse at " & x & ", " & y)
    End Sub

    Private Function DrawArrow(up As Boolean, color As Color) As Bitmap
        Dim bmp As New Bitmap(32, 32)
        Using g = Graphics.FromImage(bmp), brush As New SolidBrush(color)
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            If Not up Then
                ' The down arrow is the up arrow mirrored top to bottom.
                g.TranslateTransform(0, 32)
                g.ScaleTransform(1, -1)
            End If
            g.FillPolygon(brush, New Point() {New Point(16, 2), New Point(30, 18), New Point(21, 18), New Point(21, 30),
                                              New Point(11, 30), New Point(11, 18), New Point(2, 18)})
        End Using
        Return bmp
    End Function

    ''' <summary>
    ''' A 4.3" display screen: floor number and up arrow on a blue background.
    ''' </summary>
    Private Function DrawDisplay() As Bitmap
        Dim bmp As New Bitmap(480, 272)
        Using g = Graphics.FromImage(bmp), font As New Font(FontFamily.GenericSansSerif, 120, FontStyle.Bold, GraphicsUnit.Pixel)
            g.Clear(Color.MidnightBlue)
            g.DrawString("3", font, Brushes.White, 60, 60)
            g.DrawImage(DrawArrow(True, Color.LimeGreen), 260, 60, 160, 160)
        End Using
        Return bmp
    End Function
End Class

''' <summary>
''' Grid cell whose editor is the library's CustomDataGridComboBox.
''' </summary>
Public Class HoverComboBoxCell
    Inherits DataGridViewComboBoxCell

    Public Overrides ReadOnly Property EditType As Type
        Get
            Return GetType(CustomDataGridComboBox)
        End Get
    End Property
End Class
