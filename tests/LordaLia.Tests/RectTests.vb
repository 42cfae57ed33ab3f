''' <summary>003: library setup and the geometry of the fields in the editor view.</summary>
Public Class RectTests
    <Fact>
    Public Sub InitializeLibrary_SetsTheDisplayAndKeepsTheCallersStrings()
        Dim strings As New Dictionary(Of String, String) From {{"OK", "Fine"}, {"EMPTY", ""}}
        Initialization.InitializeLibrary(320, 240, 8, 4, "App", TmpDir, TmpDir, strings, 10, "_")
        ' The key is added after InitializeLibrary and is still found, so the library reads the
        ' caller's dictionary itself. Empty and missing entries both give ???.
        strings("LATE") = "Later"
        Assert.Equal({"Fine", "???", "???", "Later"}, {Initialization.Strings("OK"), Initialization.Strings("EMPTY"), Initialization.Strings("MISSING"), Initialization.Strings("LATE")})

        Dim r As New ImgRect(New Rectangle(0, 0, 20, 20))
        ' MaxSize and MaxArea follow the 320 x 240 display: 320 * 240 = 76800.
        Assert.Equal(New Size(320, 240), r.MaxSize)
        Assert.Equal(320 * 240, r.MaxArea)
        ' A 1 x 1 request comes out as 8 x 4, matching the 8 and 4 passed to InitializeLibrary.
        r.SetDimensions(1, 1)
        Assert.Equal(New Rectangle(0, 0, 8, 4), r.Rect)
    End Sub

    <Fact>
    Public Sub Drag_MovesByTheViewDeltaAndKeepsEachAxisInsideTheLimits()
        Init(200, 100)
        Initialization.SetZoom(2)
        Dim r As New ImgRect(New Rectangle(10, 10, 40, 20))
        ' MouseOffset is the view point where the drag starts. Each move is measured from it in
        ' view pixels and divided by the zoom of 2.
        r.MouseOffset = New Point(30, 30)
        r.BeginRectOperationFromView(RectOperationsFromView.Move)
        Assert.True(r.PreviewMoveFromView(New Point(110, 50)))
        ' From (30, 30) to (110, 50) is (80, 20) in the view and (40, 10) in the field, so the
        ' top-left corner goes from (10, 10) to (50, 20).
        r.MoveFromView(New Point(110, 50))
        Assert.Equal(New Rectangle(50, 20, 40, 20), r.Rect)
        ' X would leave the limits, so only Y follows the mouse.
        Assert.False(r.PreviewMoveFromView(New Point(390, 70)))
        ' The delta (360, 40) / 2 = (180, 20) would put the left edge at 190, past 200 - 40 = 160.
        ' So X stays at 50 while Y becomes 10 + 20 = 30.
        r.MoveFromView(New Point(390, 70))
        r.EndRectOperationFromView()
        Assert.Equal(New Rectangle(50, 30, 40, 20), r.Rect)
        ' The view rectangle is the field doubled by the zoom.
        Assert.Equal(New Rectangle(100, 60, 80, 40), r.ViewRect)
        Assert.True(r.ContainsPoint(New Point(180, 100)))
        ' The right and bottom view edges, 100 + 80 = 180 and 60 + 40 = 100, still count as
        ' inside; one pixel further does not.
        Assert.False(r.ContainsPoint(New Point(181, 100)))
    End Sub

    <Fact>
    Public Sub Resize_SidesRespectMinimumMaximumAndArea_CornersKeepTheAspectRatio()
        Init(200, 100)
        Dim r As New ImgRect(New Rectangle(10, 10, 40, 20)) With {.MaxSize = New Size(100, 50), .MaxArea = 1800}
        ' At zoom 1 the right edge moves to 90, so the width is 90 - 10 = 80.
        r.SizeRightFromView(New Point(90, 0))
        Assert.Equal(80, r.Width)
        r.SizeRightFromView(New Point(120, 0))  ' wider than MaxSize
        r.SizeBottomFromView(New Point(0, 35))  ' 80 x 25 is over MaxArea
        r.SizeTopFromView(New Point(0, 27))     ' lower than the minimum height
        ' Each of the three refused changes leaves the rectangle as it was rather than clamping
        ' it: width 110 is over 100, 80 x 25 = 2000 is over 1800, and height 30 - 27 = 3 is too
        ' small.
        Assert.Equal(New Rectangle(10, 10, 80, 20), r.Rect)

        r.Rect = New Rectangle(10, 10, 40, 20)
        r.BeginRectOperationFromView(RectOperationsFromView.SizeRightBottom)
        ' The right edge moves to 70, giving width 60. The height follows the 40:20 ratio to 30,
        ' and the point's Y is not used.
        r.SizeBottomRightFromView(New Point(70, 0))
        r.EndRectOperationFromView()
        Assert.Equal(New Rectangle(10, 10, 60, 30), r.Rect)
    End Sub

    <Fact>
    Public Sub Overlaps_PushesADraggedFieldClearOfItsNeighbour()
        Init(200, 100)
        Dim a As New ImgRect(New Rectangle(10, 10, 40, 20), True, DisplayItem.CELogo)
        Dim b As New ImgRect(New Rectangle(100, 10, 40, 20), True, DisplayItem.CustomerLogo)
        a.MouseOffset = New Point(10, 10)
        a.BeginRectOperationFromView(RectOperationsFromView.Move)
        ' The delta (80, 2) from the offset (10, 10) puts the field at (90, 12), over the
        ' neighbour that starts at x 100.
        a.MoveFromView(New Point(90, 12))
        ' Overlaps moves the field back until its right edge meets the neighbour: 100 - 40 = 60.
        a.Overlaps()
        a.EndRectOperationFromView()
        Assert.Equal(New Rectangle(60, 12, 40, 20), a.Rect)
        ' An unused neighbour no longer blocks.
        b.Used = False
        a.MoveFromView(New Point(90, 12))
        a.Overlaps()
        Assert.Equal(90, a.Left)
    End Sub

    <Fact>
    Public Sub Used_LeavesAFieldThatCannotBeClearedOfItsNeighbourWhereItWas()
        Init(200, 100)
        Dim wide As New ImgRect(New Rectangle(0, 0, 200, 60), True, DisplayItem.CustomerLogo)
        Dim a As New ImgRect(New Rectangle(20, 40, 40, 50), True, DisplayItem.CELogo)
        ' The new field overlaps the wide one, which spans y 0 to 60, yet its rectangle stays
        ' exactly as given.
        Assert.Equal(New Rectangle(20, 40, 40, 50), a.Rect)
    End Sub

    <Fact>
    Public Sub CheckValues_CorrectTypedPositionsAndSizesToStayClearOfNeighbours()
        Init(200, 100)
        Dim a As New ImgRect(New Rectangle(10, 10, 40, 20), True, DisplayItem.CELogo)
        Dim b As New ImgRect(New Rectangle(100, 10, 40, 20), True, DisplayItem.CustomerLogo)
        Dim v As String = Nothing
        ' Each Check returns False when it corrects the value and writes the corrected text into
        ' v. Here a left of 90 would overlap the neighbour, so it becomes 100 - 40 = 60.
        Assert.False(a.CheckLeft(90, v))
        Assert.Equal("60", v)
        Assert.False(a.CheckWidth(103, v))   ' cut at the neighbour, then rounded down to a multiple of 4
        Assert.Equal("88", v)
        ' The bottom limit is 100, so the largest top for a 20 px high field is 80.
        Assert.False(a.CheckTop(95, v))      ' past the bottom limit
        Assert.Equal("80", v)
        Assert.True(a.CheckHeight(30, v))
        ' 5 is below the 8 px minimum set up by Init.
        Assert.False(a.CheckHeight(5, v))
        Assert.Equal("8", v)
    End Sub

    <Fact>
    Public Sub Proximity_FindsScreenEdgesAndNearNeighboursOfTheSameScreen()
        Init(200, 100)
        Dim a As New ImgRect(New Rectangle(30, 30, 40, 20), screen:="P")
        Dim b As New ImgRect(New Rectangle(80, 30, 40, 20), screen:="P")
        Dim other As New ImgRect(New Rectangle(30, 55, 40, 20), screen:="Q")
        Dim group = Proximity.ProximityTest.ProximityGroups("P")
        ' a's right edge at 70 is 10 px from b at 80, within 20.
        Assert.True(group.ProximityTestRight(a, 20))
        ' a is 30 px from the left screen edge, beyond 20.
        Assert.False(group.ProximityTestLeft(a, 20))
        ' a is 30 px from the top edge, within 31.
        Assert.True(group.ProximityTestTop(a, 31))
        ' The field 5 px below a belongs to screen Q, so only the 50 px to the bottom edge counts.
        Assert.False(group.ProximityTestBottom(a, 20))
        b.Used = False
        ' With b unused, the nearest thing to the right of a is the screen edge, 200 - 70 = 130 px
        ' away.
        Assert.False(group.ProximityTestRight(a, 31))
        b.Used = True
        Initialization.ResetLibrary()   ' forgets the registered fields
        Assert.False(group.ProximityTestRight(a, 31))
        Initialization.EffectiveDisplayRotation = StandardRotations._90deg
        ' Turned, the panel is 100 px wide, so the right edge is 100 - 70 = 30 px away, within 31.
        Assert.True(group.ProximityTestRight(a, 31))   ' the turned panel is 100 px wide
    End Sub

    <Fact>
    Public Sub Rulers_AreDrawnOnlyOnSidesWithoutANeighbour()
        Init(200, 100)
        Initialization.EnableMillimiteredRulers = True
        Dim a As New ImgRect(New Rectangle(30, 30, 40, 20), screen:="R")
        Dim b As New ImgRect(New Rectangle(80, 30, 40, 20), screen:="R")
        Dim g As Graphics = Nothing, bmp = Canvas(200, 100, g)
        a.DrawFor43Inches(g, StandardRotations._0deg)
        ' The strip left of a, x 10 to 29, gets ruler ink because a has no neighbour on that side.
        Assert.False(Ink(bmp.Clone(New Rectangle(10, 30, 20, 20), bmp.PixelFormat), Color.White).IsEmpty)
        ' The gap between a and b, x 71 to 79, stays white, so no ruler is drawn between
        ' neighbours.
        Assert.True(Ink(bmp.Clone(New Rectangle(71, 31, 9, 18), bmp.PixelFormat), Color.White).IsEmpty)
    End Sub

    <Theory>
    <InlineData(StandardRotations._0deg, RotateFlipType.RotateNoneFlipNone)>
    <InlineData(StandardRotations._90deg, RotateFlipType.Rotate90FlipNone)>
    <InlineData(StandardRotations._180deg, RotateFlipType.Rotate180FlipNone)>
    <InlineData(StandardRotations._270deg, RotateFlipType.Rotate270FlipNone)>
    Public Sub UnrotatedRect_IsWhereTheExportRotationPutsTheField(rotation As StandardRotations, flip As RotateFlipType)
        Init(100, 60)
        Dim r As New ImgRect(New Rectangle(10, 5, 20, 8))
        Dim g As Graphics = Nothing, screen = Canvas(100, 60, g)
        g.FillRectangle(Brushes.Black, r.Rect)
        screen.RotateFlip(flip)
        Initialization.EffectiveDisplayRotation = rotation
        ' The canvas holds the field and is turned by RotateFlip. For 90 degrees the 100 x 60
        ' canvas becomes 60 x 100, and the field at x 10 to 29, y 5 to 12 lands at x 59 - 12 = 47
        ' to 54, y 10 to 29. That is (47, 10, 8, 20), which UnrotatedRect must return.
        Assert.Equal(Ink(screen, Color.White), r.UnrotatedRect)
    End Sub
End Class
