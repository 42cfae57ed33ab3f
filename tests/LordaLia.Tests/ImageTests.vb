''' <summary>
''' 003: image slots, their preview and their export. The RGB565 writer is left out: libgdiplus cannot lock
''' a 24 bpp bitmap as RGB565.
''' </summary>
Public Class ImageTests
    ''' <summary>
    ''' Builds a 40 x 30 field at (10, 10) with three slots: slot 0 holds a red 20 x 10 PNG, slot 1
    ''' is empty, and slot 2 holds a blue 20 x 10 PNG.
    ''' </summary>
    Private Shared Function Slots() As ImgRect
        Init(200, 100)
        Dim r As New ImgRect(New Rectangle(10, 10, 40, 30)) With {.MaxIdx = 2}
        r.Image(0) = SolidPng("red.png", 20, 10, Color.Red)
        r.Image(2) = SolidPng("blue.png", 20, 10, Color.Blue)
        Return r
    End Function

    Private Shared Function BmpInfo(file As String) As Integer()
        Dim b = IO.File.ReadAllBytes(TmpDir & file)
        ' Reads the BMP header: width at byte 18, height at byte 22 and bits per pixel at byte 28.
        Return {BitConverter.ToInt32(b, 18), BitConverter.ToInt32(b, 22), BitConverter.ToInt16(b, 28)}
    End Function

    <Fact>
    Public Sub Slots_LoadTheirFilesAndThePreviewDrawsTheSelectedOneCentredOrStretched()
        Dim r = Slots()
        Assert.Equal(ImageDisplayRect.BitmapFormat.Png, r.SrcBitmapFormat(2))
        ' Names are reported with a .bmp extension although PNG files were set, and the empty slot
        ' gives an empty name.
        Assert.Equal({"red.bmp", "", "blue.bmp"}, {r.ImageName(0), r.ImageName(1), r.ImageName(2)})
        r.SelectedImage = 2
        Dim g As Graphics = Nothing, bmp = Canvas(200, 100, g)
        r.DrawFor43Inches(g, StandardRotations._0deg)
        ' Centring the 20 x 10 image in the 40 x 30 field at (10, 10) puts it at (10 + 10, 10 +
        ' 10) = (20, 20). The ink box equals exactly that, so nothing else non-white is drawn.
        Assert.Equal(New Rectangle(20, 20, 20, 10), Ink(bmp, Color.White))
        Assert.Equal(Color.White.ToArgb(), bmp.GetPixel(12, 12).ToArgb())
        r.ImageAutoSizeMode = ImageDisplayRect.ImageResizeModes.StretchAll
        r.DrawFor43Inches(g, StandardRotations._0deg)
        ' Stretched, the image covers points near both opposite corners of the field, (12, 12) and
        ' (47, 37).
        Assert.Equal({Color.Blue.ToArgb(), Color.Blue.ToArgb()}, {bmp.GetPixel(12, 12).ToArgb(), bmp.GetPixel(47, 37).ToArgb()})
        r.Image(2) = ""
        ' Clearing the name also drops the loaded bitmap.
        Assert.Null(r.Bitmap(2))
    End Sub

    <Fact>
    Public Sub ExportBitmaps_WritesEachFilledSlotAtTheFieldSizeAndLogsIt()
        Dim r = Slots(), logger As New RecLogger(), outDir = TmpDir & "png/"
        Directory.CreateDirectory(outDir)
        r.ExportBitmaps(outDir, StandardRotations._0deg, Double.NaN, Double.NaN, logger, False, False, False, ForceSavePng:=True)
        Using png As New Bitmap(outDir & "blue.png")
            ' The exported file has the field's 40 x 30 size, not the 20 x 10 of its source.
            Assert.Equal(New Size(40, 30), png.Size)
            Assert.Equal(Color.Blue.ToArgb(), png.GetPixel(0, 0).ToArgb())
        End Using
        ' The empty slot reports 0 bits. The logger gets one line and one progress step per filled
        ' slot, two of each.
        Assert.Equal({"24", "0", "24"}, {r.ExportedBmpBpp(0), r.ExportedBmpBpp(1), r.ExportedBmpBpp(2)})
        Assert.Equal("[0,0,255]", r.TransparentColor(2))
        Assert.Equal(2, logger.Lines.Count)
        Assert.Equal(2, logger.Progress)
    End Sub

    <Fact>
    Public Sub ExportBitmaps_TurnsByTheExactRotationScalesAndForces32Bits()
        Dim r = Slots()
        r.ExportBitmaps(TmpDir, StandardRotations._90deg, Double.NaN, 0.5, New RecLogger(), False, False, True)
        ' The 40 x 30 field turned a quarter becomes 30 x 40, and the 0.5 factor halves its 30 px
        ' side to 15. The last True forces 32 bits per pixel.
        Assert.Equal({15, 40, 32}, BmpInfo("red.bmp"))
        Assert.Equal("32", r.ExportedBmpBpp(0))
    End Sub
End Class
