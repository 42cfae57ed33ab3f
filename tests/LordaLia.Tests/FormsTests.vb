Imports LordaLia.Forms.ComboBoxes

''' <summary>001: the WinForms helpers. CustomDataGridComboBox's hover needs user32's GetScrollInfo, which Mono lacks.</summary>
Public Class FormsTests
    <Fact>
    Public Sub ComboImage_DrawsTheItemImageBesideItsTextOrTheTextAlone()
        ' Three items are drawn in turn: index 0 uses image 0, index 1 has ImageIndex -1, and
        ' index 2 is a plain string rather than a ComboBoxIconItem.
        Dim combo As New ComboImage()
        Dim icon As New Bitmap(16, 16)
        Graphics.FromImage(icon).Clear(Color.Red)
        combo.ImageList.Images.Add(icon)
        combo.Items.AddRange(New Object() {New ComboBoxIconItem With {.Text = "Image", .ImageIndex = 0}, New ComboBoxIconItem With {.Text = "Text"}, "Plain"})

        For i = 0 To 2
            Dim g As Graphics = Nothing, bmp = Canvas(100, 32, g)
            ' OnDrawItem is protected, so it is called through reflection. Each call paints a 100
            ' x 32 row with black text on a white background into a fresh white canvas.
            CallProtected(combo, "OnDrawItem", New DrawItemEventArgs(g, SystemFonts.DefaultFont, New Rectangle(0, 0, 100, 32), i, DrawItemState.None, Color.Black, Color.White))
            Dim p = bmp.GetPixel(8, 8)
            ' Pixel (8, 8) lies inside the 16 x 16 red icon at the row's left, so it is strongly
            ' red only for item 0.
            Assert.Equal(i = 0, p.R > 200 AndAlso p.G < 60)
            ' Beside an image the text is drawn half a row down; alone it starts at the top left.
            Dim text = Ink(bmp.Clone(New Rectangle(16, 0, 84, 32), bmp.PixelFormat), Color.White)
            Assert.Equal(i = 0, text.Top >= 14)
            ' Without an image, the leftmost text ink must fall within 3 px of the row's left
            ' edge.
            If i > 0 Then Assert.InRange(Ink(bmp, Color.White).Left, 0, 3)
        Next
    End Sub

    <Fact>
    Public Sub PreviewForm_SizesFromTheImageAndReportsHoverAndDrag()
        Dim f As New FormPreviewImage(300, 200)
        ' A 300 x 200 image is expected to give 320 x 214, and the rotated form 480 x 320. The
        ' exact pairs are what ImageWidth and ImageHeight must report.
        Assert.Equal({320, 214}, {f.ImageWidth, f.ImageHeight})
        Dim rotated As New FormPreviewImage(300, 200, True)
        Assert.Equal({480, 320}, {rotated.ImageWidth, rotated.ImageHeight})

        Dim hover As Point, drag As Point
        AddHandler f.MouseMoveAndLButtonDownAt, Sub(x, y) hover = New Point(x, y)
        AddHandler f.MouseMoveAt, Sub(x, y) drag = New Point(x, y)
        ' A move with no button down at (5, 6) is expected on MouseMoveAndLButtonDownAt, carrying
        ' the cursor position unchanged.
        CallProtected(f, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, 5, 6, 0))
        CallProtected(f, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 10, 10, 0))
        ' After a left press at (10, 10), moving to (15, 13) is expected on MouseMoveAt as the
        ' offset from the press point: 15 - 10 = 5 and 13 - 10 = 3.
        CallProtected(f, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, 15, 13, 0))
        Assert.Equal(New Point(5, 6), hover)
        Assert.Equal(New Point(5, 3), drag)
    End Sub

    <Fact>
    Public Sub PreviewForm_ForwardsVisibleChangedOnlyOnceAParentIsSet()
        Dim f As New FormPreviewImage(300, 200), count = 0
        AddHandler f.VisibleChanged, Sub(s, e) count += 1
        ' Before SetFormParent, showing and hiding leave the counter at 0. After it, one Show
        ' counts exactly once.
        f.Show()
        f.Hide()
        Assert.Equal(0, count)
        f.SetFormParent(New Form())
        f.Show()
        Assert.Equal(1, count)
        f.Close()
    End Sub

    <Fact>
    Public Sub MessageFilter_NeverBlocksAMessage()
        Dim filter As New MessageFilter()
        ' PreFilterMessage returning False lets the message go on to its window; both message ids
        ' are expected to pass through.
        Assert.False(filter.PreFilterMessage(Message.Create(IntPtr.Zero, &H200, IntPtr.Zero, IntPtr.Zero)))
        Assert.False(filter.PreFilterMessage(Message.Create(IntPtr.Zero, &H100, IntPtr.Zero, IntPtr.Zero)))
    End Sub

    <Fact>
    Public Sub TextLogger_WritesLinesAndDrivesTheProgressBarAndPercentLabel()
        Dim box As New TextBox With {.Multiline = True}, bar As New ToolStripProgressBar(), label As New ToolStripStatusLabel()
        Dim logger As New TextLogger()
        logger.SetLogTextBox(box) : logger.SetLogProgressBar(bar) : logger.SetLogStatusLabel(label)
        logger.Init(4)
        ' With Init(4), one step of progress is 1 / 4, shown as 25%.
        logger.IncrementProgress()
        Assert.Equal("25%", label.Text)
        ' Forward slashes in the logged text come out as backslashes, and the line ends with a
        ' newline.
        logger.Log("dir/file")
        Assert.Equal("dir\file" & vbNewLine, box.Text)
        ' Adding 9 to the current 1 would give 10, but the bar is expected to stop at the total of
        ' 4 set by Init.
        logger.IncrementProgress(9)
        Assert.Equal(4, bar.Value)
        ' EndLog empties the percent label.
        logger.EndLog()
        Assert.Equal("", label.Text)
    End Sub

    <Fact>
    Public Sub TextLogger_HoldsProgressLinesBackUntilFinalize()
        Dim box As New TextBox With {.Multiline = True}, bar As New ToolStripProgressBar(), label As New ToolStripStatusLabel()
        Dim logger As New TextLogger()
        logger.SetLogTextBox(box) : logger.SetLogProgressBar(bar) : logger.SetLogStatusLabel(label)
        logger.Init(2)
        ' A line logged with a progress value is held back from the text box, while the bar moves
        ' to that value.
        logger.Log("a", 1)
        Assert.Equal("", box.Text)
        Assert.Equal(1, bar.Value)
        ' Passing True as the third argument writes the held line and this one together, in order.
        logger.Log("b", 2, True)
        Assert.Equal("a" & vbNewLine & "b" & vbNewLine, box.Text)
    End Sub
End Class
