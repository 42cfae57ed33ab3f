Imports System.Drawing.Imaging

''' <summary>
''' 003: text styling, measuring and export. Left out under Mono: the two-colour exporters (libgdiplus
''' cannot lock a bitmap as RGB565) and turned exports (libgdiplus crashes turning a 24 bpp bitmap that a
''' Graphics still draws on).
''' </summary>
Public Class TextTests
    ''' <summary>
    ''' Draws t unrotated on a fresh 200x100 canvas and returns Ink of that canvas against white;
    ''' later tests compare that rectangle's position and size.
    ''' </summary>
    Private Shared Function Drawn(t As TxtRect) As Rectangle
        Dim g As Graphics = Nothing, bmp = Canvas(200, 100, g)
        t.DrawFor43Inches(g, StandardRotations._0deg)
        Return Ink(bmp, Color.White)
    End Function

    <Theory>
    <InlineData(TextDisplayRect.TextAlignments.Left, 0)>
    <InlineData(TextDisplayRect.TextAlignments.Center, 1)>
    <InlineData(TextDisplayRect.TextAlignments.Right, 2)>
    Public Sub Preview_PlacesTheTextByItsAlignmentOnTheBottomOfTheField(alignment As TextDisplayRect.TextAlignments, halvesOfFreeSpaceOnTheLeft As Integer)
        Init(200, 100)
        Dim t As New TxtRect(New Rectangle(20, 10, 150, 60)) With {.TextAlignment = alignment}
        t.PreviewText(0) = "HHH"
        Dim box = Drawn(t)
        ' `*` binds tighter than `\`, so the free width is scaled before halving; with a 60 px
        ' wide box, Center gives 20 + 1*90\2 = 65 and Right gives 20 + 2*90\2 = 110, so the box
        ' ends at 170, the field's right edge.
        Dim expectedLeft = 20 + halvesOfFreeSpaceOnTheLeft * (150 - box.Width) \ 2
        Assert.InRange(box.Left, expectedLeft - 2, expectedLeft + 2)
        ' 70 is the field's bottom (10 + 60); the text's bottom must lie at most 8 px above it.
        Assert.InRange(70 - box.Bottom, 0, 8)
    End Sub

    <Fact>
    Public Sub Preview_DrawsShadowAndScrollsTheTextWhileTheAnimationRuns()
        Init(200, 100)
        Dim t As New TxtRect(New Rectangle(20, 10, 150, 60)) With {.TextAlignment = TextDisplayRect.TextAlignments.Center}
        t.PreviewText(0) = "HHH"
        t.FontColor = New SolidBrush(Color.Red)
        Dim plain = Drawn(t)
        t.UseShadow = True
        Dim g As Graphics = Nothing, bmp = Canvas(200, 100, g)
        t.DrawFor43Inches(g, StandardRotations._0deg)
        ' Rectangle.Bottom is exclusive, so this reads the row just below the plain text, from its
        ' left edge to 2 px past its right edge; the shadow must leave black there.
        Assert.Contains(Color.Black.ToArgb(), Enumerable.Range(plain.Left, plain.Width + 2).Select(Function(x) bmp.GetPixel(x, plain.Bottom).ToArgb()))

        t.UseShadow = False
        t.Scrolling = TextDisplayRect.ScrollingTypes.Horizontal
        ' While the animation is stopped, scrolling leaves the drawing unchanged; the offset only
        ' shows once the animation starts.
        t.Scroll(-10, 0)
        Assert.Equal(plain, Drawn(t))
        t.StartScrollingAnimation()
        Assert.Equal(plain.Left - 10, Drawn(t).Left)
        ' Stopping and restarting the animation draws the text at its unscrolled position again.
        t.StopScrollingAnimation()
        t.StartScrollingAnimation()
        Assert.Equal(plain.Left, Drawn(t).Left)
    End Sub

    <Fact>
    Public Sub PictureOfTheScreen_DrawsTheTextAtTheFontsPixelSize()
        Init(200, 100)
        Dim t As New TxtRect(New Rectangle(20, 10, 150, 60))
        t.PreviewText(0) = "HHH"
        Dim g As Graphics = Nothing, bmp = Canvas(200, 100, g)
        ' The screen picture is drawn on its own canvas, and its ink height must match the
        ' preview's within 1 px.
        t.DrawOnBitmap(g, StandardRotations._0deg)
        Dim preview = Drawn(t).Height
        Assert.InRange(Ink(bmp, Color.White).Height, preview - 1, preview + 1)
    End Sub

    <Fact>
    Public Sub FontDescriptors_GiveTheColourAsRgb565AndTheFontInWords()
        Init()
        Dim t As New TxtRect(New Rectangle(0, 0, 50, 20))
        t.FontColor = New SolidBrush(Color.FromArgb(255, 128, 0))
        ' RGB565 keeps the top 5, 6 and 5 bits of each channel: 255>>3 = 31 gives 0xF800, 128>>2 =
        ' 32 gives 0x0400, and 0 adds nothing, so the sum is 0xFC00. Blue gives 255>>3 = 0x1F.
        Assert.Equal("0xFC00", t.FontColorDesc16)
        t.FontColor = New SolidBrush(Color.Blue)
        Assert.Equal("0x001F", t.FontColorDesc16)
        Assert.Equal("R=0; G=0; B=255", t.FontColorDescRGB)
        Assert.Equal(t.FontStyle.Name & ", 20 pixel, Regular", t.FontDescription)
    End Sub

    <Fact>
    Public Sub MeasureString_GivesTheInkBoxAndItsOffsetFromTheDrawOrigin()
        Dim g As Graphics = Nothing, bmp = Canvas(300, 100, g)
        Dim font As New Font(FontFamily.GenericSansSerif, 40, System.Drawing.FontStyle.Regular, GraphicsUnit.Pixel)
        ' MeasureString writes the ink offset into mx and my; the -1 start values must be
        ' replaced.
        Dim mx As Single = -1, my As Single = -1
        Dim size = Utilities.Utilities.MeasureString(g, "HHH", font, mx, my)
        ' Drawing at 10 minus the offsets should put the ink's left edge near x = 10 and its right
        ' edge near 10 + size.Width.
        g.DrawString("HHH", font, Brushes.Black, 10 - mx, 10 - my)
        Dim box = Ink(bmp, Color.White)
        Assert.InRange(box.Left, 8, 14)
        Assert.InRange(box.Right, 10 + size.Width - 4, 10 + size.Width + 2)
    End Sub

    <Fact>
    Public Sub TextMetrics_MeasureTheWidestPreviewTextWithinTheLimits()
        Init(400, 100)
        Dim t As New TxtRect(New Rectangle(0, 0, 100, 40))
        t.PreviewText(0) = "i"
        t.PreviewText(1) = "WWWW"
        Dim g As Graphics = Nothing, bmp = Canvas(10, 10, g)
        Dim mx, my As Single
        ' The expected width is that of the wider preview text, "WWWW", in the TxtRect's font
        ' family at 20 px.
        Dim expected = Utilities.Utilities.MeasureString(g, "WWWW", New Font(t.FontStyle.FontFamily, 20, System.Drawing.FontStyle.Regular, GraphicsUnit.Pixel), mx, my)
        Assert.Equal(CInt(expected.Width), t.MeasureFor43Inches(g, StandardRotations._0deg).Width)
        t.Limits = New Rectangle(0, 0, 30, 20)
        ' Once Limits is smaller than the measured text, the measurement is exactly the size of
        ' Limits.
        Assert.Equal(New Size(30, 20), t.MeasureFor43Inches(g, StandardRotations._0deg))
    End Sub

    <Fact>
    Public Sub ExportBitmaps_SavesOneBitmapPerPreviewTextNamedByItsDescriptor()
        Init()
        Dim t As New TxtRect(New Rectangle(0, 0, 50, 30)), logger As New RecLogger()
        t.PreviewText(0) = "A" : t.PreviewText(1) = "B"
        Dim codec = ImageCodecInfo.GetImageEncoders().First(Function(c) c.FormatID = ImageFormat.Bmp.Guid)
        ' An empty parameter set, so the BMP encoder uses its defaults.
        Dim prms As New EncoderParameters(0)
        ' With no items and no name format, the exporter writes one bitmap per preview text, named
        ' Text plus the index, each the size of the field.
        t.ExportBitmaps(TmpDir, PixelFormat.Format24bppRgb, codec, prms, False, Nothing, Nothing, logger)
        Using a As New Bitmap(TmpDir & "Text0.bmp"), b As New Bitmap(TmpDir & "Text1.bmp")
            Assert.Equal({New Size(50, 30), New Size(50, 30)}, {a.Size, b.Size})
            Assert.False(Ink(a, Color.White).IsEmpty)
        End Using
        ' The logger counts one progress step for each exported bitmap.
        Assert.Equal(2, logger.Progress)
        ' Given items are named by index in the given format.
        t.ExportBitmaps(TmpDir, PixelFormat.Format24bppRgb, codec, prms, False, {"C"}, {"{F=}", "0#"}, logger)
        ' The index 0 formatted with "0#" gives the file name "00".
        Assert.True(IO.File.Exists(TmpDir & "00.bmp"))
    End Sub
End Class
