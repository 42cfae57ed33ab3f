''' <summary>003: project sections, read back by Load and by the per-orientation defaults.</summary>
Public Class SectionTests
    Private Shared Function Saved(r As DisplayRect) As String
        ' Save writes the field's section into a string, so it can be read back or searched.
        Dim w As TextWriter = New StringWriter()
        r.Save(w)
        Return w.ToString()
    End Function

    Private Shared Function StyledText() As TxtRect
        ' Sets style values that Load must bring back; the first preview text spans two lines.
        Dim t As New TxtRect(New Rectangle(10, 20, 60, 30)) With {.TextAlignment = TextDisplayRect.TextAlignments.Right, .UseGradient = True, .UseShadow = True,
            .Scrolling = TextDisplayRect.ScrollingTypes.Horizontal, .IndexOfWrappingDisplayParamenter = 4, .PreventAutoSize = False}
        ' The 12.5 point bold font and the colour (10, 20, 30) are compared after loading.
        t.FontStyle = New Font(FontFamily.GenericSansSerif, 12.5F, System.Drawing.FontStyle.Bold)
        t.FontColor = New SolidBrush(Color.FromArgb(255, 10, 20, 30))
        t.PreviewText(0) = "One" & vbCrLf & "Two"
        t.PreviewText(1) = "x"
        Return t
    End Function

    <Fact>
    Public Sub ImageSection_SaveThenLoadRestoresTheFieldAndItsExtraInfo()
        Init()
        ' Used is set to False after construction, so the round trip must carry a value other than
        ' the constructor's True.
        Dim a As New ImgRect(New Rectangle(10, 20, 40, 30)) With {.MaxIdx = 2, .IndexOfWrappingDisplayParamenter = 3, .PreventAutoSize = False,
            .ImageAutoSizeMode = ImageDisplayRect.ImageResizeModes.StretchAll, .Extra = New Collection From {"Tag=7"}}
        a.Used = False
        ' b starts with an empty rectangle and an Extra holding only the key Tag. After Load,
        ' Extra(1), the first item of the 1-based Collection, is the saved value 7.
        Dim b As New ImgRect(Rectangle.Empty) With {.Extra = New Collection From {"Tag"}}
        b.Load(New StringBuilder(Saved(a)))
        Assert.Equal(a.Rect, b.Rect)
        Assert.Equal({"False", "2", "3", "False", "StretchAll", "7"}, {b.Used.ToString(), b.MaxIdx.ToString(), b.IndexOfWrappingDisplayParamenter.ToString(),
                     b.PreventAutoSize.ToString(), b.ImageAutoSizeMode.ToString(), CStr(b.Extra(1))})
    End Sub

    <Fact>
    Public Sub ImageSection_SaveWritesEachImageUnderItsKeyInTheDefaultFolder()
        Init()
        Dim a As New ImgRect(New Rectangle(10, 20, 40, 30)) With {.MaxIdx = 1}
        a.Image(1) = SolidPng("logo.png", 4, 4, Color.Red)
        ' The slot's bare name is written after the default folder /sys/ under key Img1. Splitting
        ' on both CR and LF keeps the check independent of the newline used.
        Assert.Contains("Img1=/sys/logo.png", Saved(a).Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries))
        ' The empty slot 0 writes no key at all.
        Assert.DoesNotContain("Img0=", Saved(a))
    End Sub

    <Fact>
    Public Sub TextSection_SaveThenLoadRestoresStyleRectTextsAndExtraInfo()
        Init()
        Dim a = StyledText()
        a.Extra = New Collection From {"FriendlyName=Lobby"}
        Dim b As New TxtRect(Rectangle.Empty) With {.Extra = New Collection From {"FriendlyName"}}
        ' An unrelated section and a blank line come first, so Load must read past them to the
        ' field's own section.
        Dim reader As TextReader = New StringReader("[Other]" & vbCrLf & "A=1" & vbCrLf & vbCrLf & Saved(a))
        b.Load(reader)
        Assert.Equal(a.Rect, b.Rect)
        Assert.Equal(a.FontStyle, b.FontStyle)
        Assert.Equal(a.FontColor.Color.ToArgb(), b.FontColor.Color.ToArgb())
        Assert.Equal({"Right", "True", "True", "Horizontal", "4", "False", "Lobby"}, {b.TextAlignment.ToString(), b.UseGradient.ToString(), b.UseShadow.ToString(),
                     b.Scrolling.ToString(), b.IndexOfWrappingDisplayParamenter.ToString(), b.PreventAutoSize.ToString(), CStr(b.Extra(1))})
        ' The first preview text keeps its embedded CR LF through save and load.
        Assert.Equal({a.PreviewText(0), "x"}, {b.PreviewText(0), b.PreviewText(1)})
    End Sub

    <Fact>
    Public Sub Load_LeavesTheFieldAsItIsWhenItsSectionIsMissing()
        Init()
        Dim t As New TxtRect(New Rectangle(1, 2, 30, 40))
        Dim reader As TextReader = New StringReader("[Other]" & vbCrLf & "A=1" & vbCrLf)
        t.Load(reader)
        ' Both Load overloads, from a TextReader and from a StringBuilder, find no [Text.Floor]
        ' section and change nothing.
        t.Load(New StringBuilder("[Other]"))
        Assert.Equal(New Rectangle(1, 2, 30, 40), t.Rect)
        ' Reading a section that is not present gives Nothing.
        Assert.Null(Utilities.Utilities.ReadProjectFileSection(New StringBuilder("[A]"), "[B]"))
        ' Values may hold "=" in the project content.
        Assert.Equal("a=b", Utilities.Utilities.ReadProjectFileSection(New StringBuilder("[A]" & vbCrLf & "K=a=b"), "[A]")("K"))
    End Sub

    <Fact>
    Public Sub ImageDefaults_FillOneOrientationFromTheDefaultProject()
        Init()
        Dim r As New ImgRect(New Rectangle(0, 0, 10, 10))
        ' A default project for the field's own [RGB565.Logo] section, read into orientation 1
        ' only.
        Dim prj As New StringBuilder(String.Join(vbCrLf, "[RGB565.Logo]", "Used=False", "DisplayRect.Left=5", "DisplayRect.Top=6", "DisplayRect.Right=25",
                                                 "DisplayRect.Bottom=46", "MinIdx=0", "MaxIdx=3", "Img3=/default_v_images/sys/d.png", "Extra=1", ""))
        ' LoadDefaultValues returns the section's key-value pairs, and the returned pairs include
        ' Extra = 1.
        Dim values = r.LoadDefaultValues(prj, 1)
        Assert.Equal("1", values("Extra"))
        ' Left 5, top 6, right 25 and bottom 46 become the rectangle (5, 6, 20, 40).
        Assert.Equal(New Rectangle(5, 6, 20, 40), r.DefaultRect(1))
        Assert.False(r.UsedAsDefault(1))
        ' The stored path resolves to the test folder plus d.png. Slot 0, absent from the section,
        ' gives an empty name.
        Assert.Equal({TmpDir & "d.png", ""}, {r.DefaultImage(1, 3), r.DefaultImage(1, 0)})
        ' Orientation 0 was not loaded and stays empty; a missing section returns Nothing.
        Assert.Equal(Rectangle.Empty, r.DefaultRect(0))
        Assert.Null(r.LoadDefaultValues(New StringBuilder("[Other]"), 0))
    End Sub

    <Fact>
    Public Sub TextDefaults_FillOneOrientationFromTheKeysSaveWrites()
        Init()
        ' The defaults are read from exactly what Save writes for StyledText.
        Dim prj As New StringBuilder(Saved(StyledText()))
        Dim t As New TxtRect(Rectangle.Empty)
        Assert.NotNull(t.LoadDefaultValues(prj, 0))
        Assert.Equal(New Rectangle(10, 20, 60, 30), t.DefaultRect(0))
        Assert.True(t.UsedAsDefault(0))
        Assert.Equal(12.5F, t.DefaultFontStyle(0).Size)
        Assert.True(t.DefaultFontStyle(0).Bold)
        Assert.Equal(Color.FromArgb(255, 10, 20, 30).ToArgb(), t.DefaultFontColor(0).Color.ToArgb())
        Assert.Equal({"Right", "True", "True", "Horizontal"}, {t.DefaultTextAlignment(0).ToString(), t.DefaultUseGradient(0).ToString(),
                     t.DefaultUseShadow(0).ToString(), t.DefaultScrolling(0).ToString()})
        Assert.Equal({"One" & vbCrLf & "Two", "x"}, {t.DefaultPreviewText(0, 0), t.DefaultPreviewText(0, 1)})
        ' Orientation 1 was never filled, so its font is Nothing.
        Assert.Null(t.DefaultFontStyle(1))
        t.Used = False
        ' ResetDefaultIsUsed(0) sets Used back from False to orientation 0's default, True.
        t.ResetDefaultIsUsed(0)
        Assert.True(t.Used)
    End Sub
End Class
