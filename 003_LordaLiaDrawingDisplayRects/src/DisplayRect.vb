Imports System.IO
Imports System.Text
Imports LordaLia.Drawing.DisplayRects.Overlapping

''' <summary>
''' Base class for the display screens and parameters
''' </summary>
Public MustInherit Class DisplayRect
    Implements IExportableGroup

    Protected m_WrappingDisplayParameter As Object = Nothing
    Protected m_IndexOfWrappingDisplayParameter As Integer = -1
    Private m_LastHWRatio As Double = 1.0 'The ratio of height and width (Height / width) last seen for the display rectangle
    Protected m_DefaultRects(1) As Rectangle 'Array containing default rectangles for landscape (0) and portrait orientation(1)
    Protected m_LockedSize As Boolean = False
    Protected m_PreventAutoSize As Boolean = True
    Protected m_bUsed As Boolean 'Determines if the current rect is used or not
    Protected m_bUsedAsDefault(1) As Boolean 'Determines if the rect should be used by default (for each orientation landscape (0) and portrait(1))
    Protected m_DisplayRect As Rectangle 'Current rect 
    Protected LimitLeft As Integer 'Limits where the current rectangle can be located  
    Protected LimitRight As Integer
    Protected LimitTop As Integer
    Protected m_szMouseOffset As Point 'The Coordinates of the mouse at the time when an element is start to be dragged
    Protected LimitBottom As Integer
    Protected m_BackColor As Color 'defines the backgroundc color of the current rectangle
    Protected m_ParentDisplayBkColor As Color 'defines the background color of the parent display 
    Protected m_ItemName As DisplayItem '(line name)
    Protected m_AssociatedRowIndex As Integer 'Variable defining the order when several rectangled overlap (to display which one is on top of the others)
    Public TransparentBackground As Boolean = False 'Background are normally transparent unless they are full screen
    Private m_MaxWidth As Integer = GlobalData.DisplayResolutionX 'maximum width allowed for the display rectangle
    Private m_MaxHeight As Integer = GlobalData.DisplayResolutionY 'Maximum height allowed for the display rectangle
    ''' <summary>
    ''' The default maximum area is the full display. MaxArea can lower it, and every sizing
    ''' path checks width * height against it.
    ''' </summary>
    Private m_MaxArea As Integer = (GlobalData.DisplayResolutionX * GlobalData.DisplayResolutionY) 'Maximum area
    Private m_TestForOverlapping As Boolean = False 'Variable defining if the given rectangle should be tested for overlapping or not
    Private m_TestForProximity As Boolean = False
    Private m_ProximityGroup As Proximity.ProximityTestGroup = Nothing
    Private m_StartingRectangle As New Rectangle 'Starting Rectangle (Before operation from View, used for calculding overlapping
    Private m_LastOperation As RectOperationsFromView 'Variable defining the last rect operation (Size, or move) used to recall of an operation was performed and also in "Overlaps" method.

    'Constructor by default
    Public Sub New(ByVal testForIntersect As Boolean, _
                   Optional ByVal parentScreenName As String = Nothing, _
                   Optional ByVal testForProximity As Boolean = False)
        If testForIntersect Then
            ' Registration happens at construction. The Used setter later removes the rect
            ' from, or re-adds it to, the same collection.
            Overlapping.OverlapTest.AddRect(Me)
        End If
        m_TestForOverlapping = testForIntersect
        ' Proximity groups are shared per parent screen name and created on first use. Without
        ' a name, no group is joined.
        If testForProximity AndAlso parentScreenName IsNot Nothing Then
            If Proximity.ProximityTest.ProximityGroups.ContainsKey(parentScreenName) = False Then Proximity.ProximityTest.ProximityGroups.Add(parentScreenName, New Proximity.ProximityTestGroup)
            Proximity.ProximityTest.ProximityGroups.Item(parentScreenName).AddRect(Me)
            Me.m_ProximityGroup = Proximity.ProximityTest.ProximityGroups.Item(parentScreenName)
        End If
        Me.m_TestForProximity = testForProximity
    End Sub

    'Constructor with parameters
    Public Sub New(ByVal itemName As DisplayItem, _
                   ByVal associatedRowIndex As Integer, _
                   ByVal testForIntersect As Boolean, _
                   Optional ByVal parentScreenName As String = Nothing, _
                   Optional ByVal testForProximity As Boolean = False)
        Me.New(testForIntersect, parentScreenName, testForProximity)
        ' By default the limits are the whole display resolution.
        Me.Limits = New Rectangle(0, 0, GlobalData.DisplayResolutionX, GlobalData.DisplayResolutionY)
        Me.m_AssociatedRowIndex = associatedRowIndex
        Me.m_ItemName = itemName
    End Sub

    Public Property WrappingDisplayParameter() As Object
        Get
            Return m_WrappingDisplayParameter
        End Get
        Set(ByVal value As Object)
            m_WrappingDisplayParameter = value
        End Set
    End Property

    Public Property IndexOfWrappingDisplayParamenter As Integer
        Get
            Return m_IndexOfWrappingDisplayParameter
        End Get
        Set(ByVal value As Integer)
            m_IndexOfWrappingDisplayParameter = value
        End Set
    End Property

    Public Overridable Function DeepCopy() As DisplayRect
        ' Returns Nothing unless a derived class overrides it, so callers must handle Nothing.
        Return Nothing
    End Function

#Region "Generic Functions to handle the overlapping of screens and parameters"

    'Operation to be performed once before an operation is acomplished from the screen
    Public Sub BeginRectOperationFromView(ByVal operation As RectOperationsFromView)
        m_LastOperation = operation
        ' This snapshot is both the reference for edge trimming in the overlap routines and
        ' the rect that Overlaps falls back to when it cannot clear a hit.
        m_StartingRectangle = m_DisplayRect
    End Sub

    'Operation to be performed once after an operation is acomplished from the screen
    Public Sub EndRectOperationFromView()
        ' Only single-side resizes store a new height/width ratio. Corner resizes leave
        ' m_LastHWRatio unchanged, so repeated corner drags keep the aspect ratio that was
        ' last set by a side drag or a direct size change.
        If (m_LastOperation = RectOperationsFromView.SizeLeft _
        OrElse m_LastOperation = RectOperationsFromView.SizeRight _
        OrElse m_LastOperation = RectOperationsFromView.SizeTop _
        OrElse m_LastOperation = RectOperationsFromView.SizeBottom) Then
            BackupCurrentHWRatio()
        End If
    End Sub

    'Methode that will set the current ratios height/width to the test variable m_LastHWRatio 
    'This method is called at initialization and every time an element is modified from the file or from a form
    Public Sub BackupCurrentHWRatio()
        ' Integer "/" yields a Double, so a zero width would store Infinity or NaN rather than
        ' throw. Skipping the update keeps the previous ratio.
        If m_DisplayRect.Width > 0 Then  'Normally cannot be an error but we never know & we are here to avoid crash
            m_LastHWRatio = m_DisplayRect.Height / m_DisplayRect.Width
        End If
    End Sub

    'Method called in the sub Overlaps when the current rectangle (m_DisplayRect) is moved
    Private Sub RemoveOverlapAfterMovingHFromView()
        Overlapping.OverlapTest.SortByLeftDescending()
        Dim sizeTestedRect As New Rectangle
        Dim locationTestedRect As New Rectangle
        Dim rectsCount As Integer = OverlapTest.RectsCount
        ' The loop is capped at the number of registered rectangles so it ends even if a shift
        ' cannot clear the overlap. Each pass moves left by the width of the rectangle just
        ' hit, and the move is taken only while X stays at or above 0.
        While (rectsCount > 0 AndAlso OverlapTest.HitTest(Me, locationTestedRect, sizeTestedRect))
            rectsCount -= 1
            Dim theoricPosition As Integer = m_DisplayRect.X - locationTestedRect.Width
            If theoricPosition >= 0 Then
                m_DisplayRect.X = theoricPosition
            End If
        End While
        Overlapping.OverlapTest.SortByLeftAscending()
        rectsCount = OverlapTest.RectsCount
        ' Second pass in the other direction: shift right by the hit rectangle's width, but
        ' only while the right edge stays strictly inside LimitRight.
        While (rectsCount > 0 AndAlso OverlapTest.HitTest(Me, locationTestedRect, sizeTestedRect))
            rectsCount -= 1
            Dim theoricPosition As Integer = m_DisplayRect.X + locationTestedRect.Width
            If (theoricPosition + m_DisplayRect.Width) < LimitRight Then
                m_DisplayRect.X = theoricPosition
            End If
        End While
        ' Any overlap that shifting could not clear is finally removed by trimming the width
        ' against the neighbour on the right.
        RemoveOverlapAfterSizeRightFromView()
    End Sub

    'Method called in the sub Overlaps when the current rectangle (m_DisplayRect) is moved
    Private Sub RemoveOverlapAfterMovingVFromView()
        Overlapping.OverlapTest.SortByTopAscending()
        Dim sizeTestedRect As New Rectangle
        Dim locationTestedRect As New Rectangle
        Dim rectsCount As Integer = OverlapTest.RectsCount
        ' Vertical pass, pushing down first and then up. It is capped by the rectangle count
        ' for the same reason as the horizontal pass.
        While (rectsCount > 0 AndAlso OverlapTest.HitTest(Me, locationTestedRect, sizeTestedRect))
            rectsCount -= 1
            Dim theoricPosition As Integer = m_DisplayRect.Y + locationTestedRect.Height
            If (theoricPosition + m_DisplayRect.Height) < LimitBottom Then
                m_DisplayRect.Y = theoricPosition
            End If
        End While
        Overlapping.OverlapTest.SortByTopDescending()
        rectsCount = OverlapTest.RectsCount
        While (rectsCount > 0 AndAlso OverlapTest.HitTest(Me, locationTestedRect, sizeTestedRect))
            rectsCount -= 1
            Dim theoricPosition As Integer = m_DisplayRect.Y - locationTestedRect.Height
            If (theoricPosition) >= 0 Then
                m_DisplayRect.Y = theoricPosition
            End If
        End While
        ' Any overlap that remains is removed by trimming the height against the neighbour
        ' below.
        RemoveOverlapAfterSizeBottomFromView()
    End Sub

    'Method called in the sub Overlaps when the current rectangle (m_DisplayRect) is moved
    Private Sub RemoveOverlapAfterMovingFromView()
        'Determine if we are moving to the corner of the rectangle, 
        'this is calculated that the user is moving horizontally the rectangle or vertically it depends what is the longer trace
        If Math.Abs(m_StartingRectangle.X - m_DisplayRect.X) > Math.Abs(m_StartingRectangle.Y - m_DisplayRect.Y) Then
            RemoveOverlapAfterMovingHFromView()
            RemoveOverlapAfterMovingVFromView()
        Else
            RemoveOverlapAfterMovingVFromView()
            RemoveOverlapAfterMovingHFromView()
        End If
    End Sub

    'Method Called in the sub overlaps when the current rectangle (m_DisplayRect) is sized from the left
    'Function to determine and adjust to avoid the overlapping if there is some
    Private Sub RemoveOverlapAfterSizeLeftFromView()
        Overlapping.OverlapTest.SortByLeftDescending()
        Dim locationTestedRect As New Rectangle
        Dim rectsCount As Integer = OverlapTest.RectsCount
        Dim newWidth As Integer
        ' The left edge snaps to the right edge of each hit neighbour, and the right edge is
        ' held at its position from before the drag. The change is applied only if the
        ' remaining width is at least 4.
        While (rectsCount > 0 AndAlso OverlapTest.HitTest(Me, m_StartingRectangle, locationTestedRect, OverlapTest.FurtherTests.TestRightIntersectedGeLeftCurrent))
            rectsCount -= 1
            newWidth = m_StartingRectangle.Right - locationTestedRect.Right
            ' Together with the step below, this rounds a non-negative width down to a
            ' multiple of 4. For example 103 becomes 102 and then 100, 101 becomes 100, and
            ' 102 becomes 100.
            If (newWidth Mod 2 <> 0) Then
                newWidth -= 1 'Adjust width even to allow the 2/4 bits per pixel format in the future
            End If
            If (newWidth Mod 4 <> 0) Then
                newWidth -= 2 'Adjust width multiple of 4 to allow the 2/4 bits per pixel format in the future
            End If
            If newWidth >= 4 Then
                m_DisplayRect.X = locationTestedRect.Right
                m_DisplayRect.Width = newWidth
            End If
        End While
    End Sub

    'Function to determine and adjust to avoid the overlapping if there is some after the sides are moved or resized
    'Method called in the sub Overlaps when the current rectangle (m_DisplayRect) is sized from the right
    Private Sub RemoveOverlapAfterSizeRightFromView()
        Dim locationTestedRect As New Rectangle
        Overlapping.OverlapTest.SortByLeftAscending()
        If (OverlapTest.HitTest(Me, locationTestedRect)) Then
            ' The right edge is pulled back to the hit neighbour's left edge, measured from
            ' the current left edge of the rect.
            Dim newWidth As Integer = locationTestedRect.Left - m_DisplayRect.Left
            If (newWidth Mod 2 <> 0) Then
                newWidth -= 1 'Adjust width even to allow the 2/4 bits per pixel format in the future
            End If
            If (newWidth Mod 4 <> 0) Then
                newWidth -= 2 'Adjust width multiple of 4 to allow the 2/4 bits per pixel format in the future
            End If
            If newWidth >= 4 Then
                m_DisplayRect.Width = newWidth
            End If
        End If
    End Sub

    'Function to determine and adjust to avoid the overlapping if there is some after the sides are moved or resized
    'Method called in the sub Overlaps when the current rectangle (m_DisplayRect) is sized from the top
    Private Sub RemoveOverlapAfterSizeTopFromView()
        Overlapping.OverlapTest.SortByTopDescending()
        Dim locationTestedRect As New Rectangle
        If (OverlapTest.HitTest(Me, locationTestedRect)) Then
            ' The top snaps to the neighbour's bottom. The height is recomputed from the
            ' starting bottom, so the bottom edge does not move.
            m_DisplayRect.Y = locationTestedRect.Bottom
            If (m_StartingRectangle.Bottom - locationTestedRect.Bottom) > 0 Then m_DisplayRect.Height = (m_StartingRectangle.Bottom - locationTestedRect.Bottom)
        End If
    End Sub

    'Method called in the sub Overlaps when the current rectangle (m_DisplayRect) is sized from the bottom
    Private Sub RemoveOverlapAfterSizeBottomFromView()
        Overlapping.OverlapTest.SortByTopAscending()
        Dim locationTestedRect As New Rectangle
        If (OverlapTest.HitTest(Me, locationTestedRect)) Then
            ' The height is cut so that the bottom meets the neighbour's top. It is left
            ' unchanged if that would not give a positive height.
            If locationTestedRect.Top - m_DisplayRect.Top > 0 Then m_DisplayRect.Height = (locationTestedRect.Top - m_DisplayRect.Top)
        End If
    End Sub

    'Method that will test if the current rectangle intersects with any other rectangle and will rectify the values if required
    'Call this method to test and adjust to avoid overlapping
    Public Sub Overlaps()
        ' Rectangles that are unused or not tested for overlap are left as they are. "Or"
        ' evaluates both operands, which is harmless here.
        If m_TestForOverlapping = False Or m_bUsed = False Then Return
        Dim locationTestedRect As New Rectangle
        Dim sizeTestedRect As New Rectangle

        'The situation defined below could arive when a screen is moved up in the central Graph View 
        'The previous rect to moved was Max or LS 25%, and the one moved not overlapped and it it re-centered above.
        'The top Overlapped when moving it down
        Select Case m_LastOperation
            Case RectOperationsFromView.Move
                RemoveOverlapAfterMovingFromView()
            Case RectOperationsFromView.SizeLeft
                RemoveOverlapAfterSizeLeftFromView()
            Case RectOperationsFromView.SizeRight
                RemoveOverlapAfterSizeRightFromView()
            Case RectOperationsFromView.SizeTop
                RemoveOverlapAfterSizeTopFromView()
            Case RectOperationsFromView.SizeBottom
                RemoveOverlapAfterSizeBottomFromView()
                'N. B.  the operations when a corner is moved is same treaded like two operations,
                'eg. when resizing from the top left, first the left side is changed and then the top, and vice-versa.
                'the result would be the same
            Case RectOperationsFromView.SizeLeftTop
                RemoveOverlapAfterSizeLeftFromView()
                RemoveOverlapAfterSizeTopFromView()
            Case RectOperationsFromView.SizeRightTop
                RemoveOverlapAfterSizeRightFromView()
                RemoveOverlapAfterSizeTopFromView()
            Case RectOperationsFromView.SizeLeftBottom
                RemoveOverlapAfterSizeLeftFromView()
                RemoveOverlapAfterSizeBottomFromView()
            Case RectOperationsFromView.SizeRightBottom
                RemoveOverlapAfterSizeRightFromView()
                RemoveOverlapAfterSizeBottomFromView()
        End Select

        'Final Hit
        If OverlapTest.HitTest(Me, locationTestedRect) Then m_DisplayRect = m_StartingRectangle
    End Sub

#End Region

#Region "Functions and properties"

    'Function used to determine if a displayed rectangle contains a given point(Point should be given in view coordinates)
    Public Function ContainsPoint(ByVal p As Point) As Boolean
        ' Both edges count as inside, so a point on ViewRight or ViewBottom is contained.
        If (p.X >= ViewLeft And p.X <= ViewRight) And _
           (p.Y >= ViewTop And p.Y <= ViewBottom) Then
            Return True
        End If
        Return False
    End Function

    'Function that will check if the left is valid or function overlapping will push it up to left before overlapping with other rectangle
    Public Function CheckLeft(ByVal newLeft As Integer, Optional ByRef replaceValue As String = Nothing) As Boolean
        Dim checkOK As Boolean = True
        Dim correctValue As Integer = newLeft
        If newLeft < LimitLeft Then
            correctValue = LimitLeft
            checkOK = False
        End If
        ' When both limits fail, the right-limit correction overrides the left one.
        If (newLeft + Width) > LimitRight Then
            correctValue = LimitRight - Width
            checkOK = False
        End If
        If m_TestForOverlapping Then
            If m_DisplayRect.Left < newLeft Then
                Overlapping.OverlapTest.SortByLeftAscending()
            Else
                Overlapping.OverlapTest.SortByLeftDescending()
            End If
            ' HitTest reads Me, so the candidate X is written into m_DisplayRect for the test
            ' and the original rect is restored straight after, every time.
            Dim finalValue As Rectangle = m_DisplayRect
            m_DisplayRect.X = correctValue
            Dim locationTestedRect, sizeTestedRect As New Rectangle
            Dim hit As Boolean = Overlapping.OverlapTest.HitTest(Me, locationTestedRect, sizeTestedRect)
            m_DisplayRect = finalValue
            ' While there is a hit, the candidate is placed against the far side of the
            ' neighbour in the direction of travel: left of it when moving right, and right of
            ' it when moving left.
            While hit
                If finalValue.Left < newLeft Then
                    correctValue = sizeTestedRect.Left - Width
                Else
                    correctValue = sizeTestedRect.Right
                End If
                m_DisplayRect.X = correctValue
                hit = Overlapping.OverlapTest.HitTest(Me, locationTestedRect, sizeTestedRect)
                m_DisplayRect = finalValue
            End While
            ' With overlap testing on, the result is always False and replaceValue is always
            ' written, even when nothing was hit.
            checkOK = False
        End If
        If checkOK = False Then
            replaceValue = CStr(correctValue)
        End If
        Return checkOK
    End Function

    'Function that will check if the top is valid or function overlapping will push it up to top before overlapping with other rectangle
    Public Function CheckTop(ByVal newTop As Integer, Optional ByRef replaceValue As String = Nothing) As Boolean
        Dim checkOK As Boolean = True
        Dim correctValue As Integer = newTop
        If newTop < LimitTop Then
            correctValue = LimitTop
            checkOK = False
        End If
        ' When both limits fail, the bottom-limit correction overrides the top one.
        If (newTop + Height) > LimitBottom Then
            correctValue = LimitBottom - Height
            checkOK = False
        End If
        If m_TestForOverlapping Then
            If m_DisplayRect.Top < newTop Then
                Overlapping.OverlapTest.SortByTopAscending()
            Else
                Overlapping.OverlapTest.SortByTopDescending()
            End If
            ' HitTest reads Me, so the candidate Y is set temporarily and the original rect is
            ' restored after each test.
            Dim finalValue As Rectangle = m_DisplayRect
            m_DisplayRect.Y = correctValue
            Dim locationTestedRect, sizeTestedRect As New Rectangle
            Dim hit As Boolean = Overlapping.OverlapTest.HitTest(Me, locationTestedRect, sizeTestedRect)
            m_DisplayRect = finalValue
            While hit
                If finalValue.Top < newTop Then
                    correctValue = sizeTestedRect.Top - Height
                Else
                    correctValue = sizeTestedRect.Bottom
                End If
                m_DisplayRect.Y = correctValue
                hit = Overlapping.OverlapTest.HitTest(Me, locationTestedRect, sizeTestedRect)
                m_DisplayRect = finalValue
            End While
            ' With overlap testing on, the result is always False and replaceValue is always
            ' written, even without a hit.
            checkOK = False
        End If
        If checkOK = False Then
            replaceValue = CStr(correctValue)
        End If
        Return checkOK
    End Function

    'Function that will check if the width is valid or function overlapping will push it up to width before overlapping with other rectangle
    Public Function CheckWidth(ByVal newWidth As Integer, Optional ByRef replaceValue As String = Nothing) As Boolean
        Dim checkOK As Boolean = True
        Dim correctValue As Integer = newWidth 'Initialize the return value 
        If newWidth < GlobalData.MIN_RECT_WIDTH Then 'Verify that the given value respects the minimum width required
            correctValue = GlobalData.MIN_RECT_WIDTH
            checkOK = False
        End If
        If Left + newWidth > LimitRight Then 'Value given keep the screen in display boundaries if not 
            correctValue = LimitRight - Left
            checkOK = False
        End If
        Dim locationTestedRect As New Rectangle
        If m_TestForOverlapping AndAlso m_bUsed Then 'Determine if a test is needed
            'Call the Sort method so the overlapped rectangles will show up in the right order 
            Overlapping.OverlapTest.SortByLeftAscending()
            Dim finalValue As Rectangle = m_DisplayRect
            ' The overlap test uses the requested width, not the value already corrected for
            ' limits. On a hit, the width is cut so the right edge meets the neighbour's left
            ' edge.
            m_DisplayRect.Width = newWidth  '< Determine here the rectangle test
            locationTestedRect = m_DisplayRect
            Dim hit As Boolean = Overlapping.OverlapTest.HitTest(Me, locationTestedRect)
            m_DisplayRect = finalValue
            If hit Then
                correctValue = locationTestedRect.Left - m_DisplayRect.Left 'Define the return value 
                checkOK = False
            End If
        End If
        'Test if the area is respected, if not reduce the width to max possible value to test
        If correctValue * Height > m_MaxArea Then
            ' This caps the width by area. For example, MaxArea 100000 with Height 300 gives
            ' 333, which the rounding below turns into 332.
            correctValue = Math.Floor(m_MaxArea / Height)
            checkOK = False
        End If
        ' Together with the next step, this rounds the width down to a multiple of 4, for
        ' example 103 to 102 to 100. It runs after the area clamp, so the clamped width is
        ' rounded too.
        If correctValue Mod 2 <> 0 Then
            correctValue = correctValue - 1 'Adjust width even to allow the 2/4 bits per pixel format in the future
            checkOK = False
        End If
        If (correctValue Mod 4 <> 0) Then
            correctValue = correctValue - 2 'Adjust width multiple of 4 to allow the 2/4 bits per pixel format in the future
            checkOK = False
        End If
        ' This clamp runs after the rounding, so whatever value it writes is returned without
        ' being rounded again.
        If correctValue > m_MaxWidth Then correctValue = m_MaxWidth : checkOK = False  'Respect the maximum width 
        If checkOK = False Then replaceValue = CStr(correctValue)
        Return checkOK
    End Function

    'Function that will check if the height is valid or function overlapping will push it up to height before overlapping with other rectangle
    Public Function CheckHeight(ByVal newHeight As Integer, Optional ByRef replaceValue As String = Nothing) As Boolean
        Dim checkOK As Boolean = True
        If m_TestForOverlapping AndAlso m_bUsed Then Overlapping.OverlapTest.SortByTopAscending()

        If m_TestForOverlapping AndAlso m_bUsed Then
            Dim finalValue As Rectangle = m_DisplayRect
            ' The requested height is tested against neighbours below. On a hit, it is cut
            ' back to reach the neighbour's top.
            m_DisplayRect.Height = newHeight '< Determine here the rectangle test
            Dim locationTestedRect As Rectangle = m_DisplayRect
            Dim hit As Boolean = Overlapping.OverlapTest.HitTest(Me, locationTestedRect)
            m_DisplayRect = finalValue
            If hit Then
                newHeight = locationTestedRect.Top - m_DisplayRect.Top
                checkOK = False
            End If
        End If

        ' Later clamps override earlier ones: min/max first, then the bottom limit, then the
        ' area. The area clamp has the final say.
        If newHeight < GlobalData.MIN_RECT_HEIGHT Then
            newHeight = GlobalData.MIN_RECT_HEIGHT
            checkOK = False
        ElseIf newHeight > m_MaxHeight Then
            newHeight = m_MaxHeight
            checkOK = False
        End If

        If Top + newHeight > LimitBottom Then
            newHeight = LimitBottom - Top
            checkOK = False
        End If

        'Test if the area is respected, if not reduce the width to max possible value to test
        If Width * newHeight > m_MaxArea Then
            ' This caps the height by area. For example, MaxArea 100000 with Width 400 gives
            ' 250.
            newHeight = Math.Floor(m_MaxArea / Width)
            checkOK = False
        End If

        If checkOK = False Then replaceValue = CStr(newHeight)
        Return checkOK
    End Function

    'Function to test if the item when dragged will meet conditions (not out of boundaries)
    Public Overridable Function PreviewMoveFromView(ByVal location As Point) As Boolean
        ' The grab offset is removed in view pixels before dividing by the zoom, so the point
        ' that was grabbed stays under the cursor. For example, with zoom 2, location 250 and
        ' offset 50, X becomes 100.
        Dim newX As Integer = CInt((location.X - m_szMouseOffset.X) / GlobalData.m_ViewZoom)
        Dim newY As Integer = CInt((location.Y - m_szMouseOffset.Y) / GlobalData.m_ViewZoom)
        Dim newRight As Integer = newX + Width
        Dim newBottom As Integer = newY + Height
        Dim checkOK As Boolean = False
        ' The move is accepted only if both axes stay inside the limits. MoveFromView instead
        ' applies each axis on its own.
        If newX >= LimitLeft And newRight <= LimitRight Then checkOK = True
        If checkOK Then
            If newY >= LimitTop And newBottom <= LimitBottom Then Return True
        End If
        Return False
    End Function

    'Procedure move (location is expressed in View coordinates)
    Public Overridable Sub MoveFromView(ByVal location As Point)
        Dim newX As Integer = CInt((location.X - m_szMouseOffset.X) / GlobalData.m_ViewZoom)
        Dim newY As Integer = CInt((location.Y - m_szMouseOffset.Y) / GlobalData.m_ViewZoom)
        Dim newRight As Integer = newX + Width
        Dim newBottom As Integer = newY + Height
        ' Each axis is applied on its own, so a drag that leaves the limits on one axis still
        ' moves along the other.
        If newX >= LimitLeft And newRight <= LimitRight Then m_DisplayRect.X = newX
        If newY >= LimitTop And newBottom <= LimitBottom Then m_DisplayRect.Y = newY
    End Sub

    'Procedure sizing of the rectangle from the left(location is expressed in View coordinates)
    Public Overridable Sub SizeLeftFromView(ByVal location As Point)
        Dim newLeft As Integer = CInt((location.X) / GlobalData.m_ViewZoom)
        Dim right As Integer = m_DisplayRect.Right
        Dim newWidth As Integer = right - newLeft
        'Test min and max dimension
        If newWidth < GlobalData.MIN_RECT_WIDTH Then Exit Sub
        If newWidth > m_MaxWidth Then Exit Sub
        'Test if the area is respected
        If newWidth * Height > m_MaxArea Then Exit Sub
        'Test if the coordinates are in the good range
        If newLeft >= LimitLeft And right <= LimitRight Then
            m_DisplayRect.Width = newWidth
            m_DisplayRect.X = newLeft
        End If
    End Sub

    'Procedure sizing of the rectangle from the right(location is expressed in View coordinates)
    Public Overridable Sub SizeRightFromView(ByVal location As Point)
        Dim rectLeft As Integer = m_DisplayRect.Left
        Dim newRight As Integer = CInt((location.X) / GlobalData.m_ViewZoom)
        Dim newWidth As Integer = newRight - rectLeft

        'Test min and max dimension
        If newWidth < GlobalData.MIN_RECT_WIDTH Then Exit Sub
        If newWidth > m_MaxWidth Then Exit Sub
        'Test if the area is respected
        If newWidth * Height > m_MaxArea Then Exit Sub
        'test if the coordinates are in the good range
        If rectLeft >= LimitLeft And newRight <= LimitRight Then
            m_DisplayRect.Width = newWidth

        End If
    End Sub

    'Procedure sizing of the rectangle from the top(location is expressed in View coordinates)
    Public Overridable Sub SizeTopFromView(ByVal location As Point)
        Dim newTop As Integer = CInt(location.Y / GlobalData.m_ViewZoom)
        Dim bottom As Integer = m_DisplayRect.Bottom
        Dim newHeight As Integer = bottom - newTop
        'test min and max dimension
        If newHeight < GlobalData.MIN_RECT_HEIGHT Or newHeight > m_MaxHeight Then Exit Sub
        'Test if the area is respected
        If newHeight * Width > m_MaxArea Then Exit Sub
        'test if the coordinates are in the good range
        If newTop >= LimitTop And bottom <= LimitBottom Then
            m_DisplayRect.Height = newHeight
            m_DisplayRect.Y = newTop
        End If
    End Sub

    'Procedure sizing of the rectangle from the bottom(location is expressed in View coordinates)
    Public Overridable Sub SizeBottomFromView(ByVal location As Point)
        Dim rectTop As Integer = m_DisplayRect.Top
        Dim newBottom As Integer = CInt(location.Y / GlobalData.m_ViewZoom)
        Dim newHeight As Integer = newBottom - rectTop
        'test min and max dimension
        If newHeight < GlobalData.MIN_RECT_HEIGHT Then Exit Sub
        If newHeight > m_MaxHeight Then Exit Sub
        'Test if the area is respected
        If newHeight * Width > m_MaxArea Then Exit Sub
        'test if the coordinates are in the good range
        If rectTop >= LimitTop AndAlso newBottom <= LimitBottom Then
            m_DisplayRect.Height = newHeight
        End If
    End Sub

    'Procedure sizing of the rectangle from the top left corner(location is expressed in View coordinates)
    Public Overridable Sub SizeTopLeftFromView(ByVal location As Point)
        Dim newLeft As Integer
        Dim newHorSize As Double
        Dim newVerSize As Double
        Dim newTop As Integer
        Dim newHetig As Integer
        Dim newLarg As Integer

        Dim right As Integer = m_DisplayRect.Right
        newHorSize = right - (CDbl(location.X) / GlobalData.m_ViewZoom)
        Dim bottom As Integer = m_DisplayRect.Bottom
        ' Corner sizing keeps the stored aspect ratio. Height follows width, for example a
        ' ratio of 0.75 and a width of 200 give a height of 150. The bottom edge stays fixed,
        ' so the top is moved up by the new height.
        newVerSize = newHorSize * m_LastHWRatio
        newLeft = CInt(CDbl(location.X) / GlobalData.m_ViewZoom)
        newTop = CInt(bottom - newVerSize)
        newLarg = CInt(newHorSize)
        newHetig = CInt(newVerSize)
        'Test min and max dimension
        If newLarg < GlobalData.MIN_RECT_WIDTH Then Exit Sub
        If newLarg > m_MaxWidth Then Exit Sub
        If newHetig < GlobalData.MIN_RECT_HEIGHT Then Exit Sub
        If newHetig > m_MaxHeight Then Exit Sub
        'Test if the area is respected
        If newLarg * newHetig > m_MaxArea Then Exit Sub
        'Test if the coordinates are in the good range
        If newLeft >= LimitLeft And right <= LimitRight And newTop >= LimitTop And bottom <= LimitBottom Then
            m_DisplayRect.Width = newLarg
            m_DisplayRect.Height = newHetig
            m_DisplayRect.X = newLeft
            m_DisplayRect.Y = newTop
        End If
    End Sub

    'Procedure sizing of the rectangle from the top right corner(location is expressed in View coordinates)
    Public Overridable Sub SizeTopRightFromView(ByVal location As Point)
        Dim newHorSize As Double
        Dim newVerSize As Double
        Dim localhetig As Integer
        Dim localLarg As Integer

        Dim rectLeft As Integer = m_DisplayRect.Left
        Dim newRight As Double = CDbl(location.X) / GlobalData.m_ViewZoom
        newHorSize = newRight - rectLeft
        Dim bottom As Integer = m_DisplayRect.Bottom
        ' Height follows width through m_LastHWRatio while the left and bottom edges stay
        ' fixed, so only the right edge and the top move.
        newVerSize = newHorSize * m_LastHWRatio
        Dim newTop As Double = bottom - newVerSize

        Dim newRightInt As Integer = CInt(newRight)
        Dim newTopInt As Integer = CInt(newTop)
        localLarg = CInt(newHorSize)
        localhetig = CInt(newVerSize)
        'Test min and max dimension
        If localLarg < GlobalData.MIN_RECT_WIDTH Then Exit Sub
        If localLarg > m_MaxWidth Then Exit Sub
        If localhetig < GlobalData.MIN_RECT_HEIGHT Then Exit Sub
        If localhetig > m_MaxHeight Then Exit Sub
        'Test if the area is respected
        If localLarg * localhetig > m_MaxArea Then Exit Sub
        'Test if the coordinates are in the good range
        If rectLeft >= LimitLeft And newRightInt <= LimitRight And newTopInt >= LimitTop And bottom <= LimitBottom Then
            m_DisplayRect.Width = localLarg
            m_DisplayRect.Height = localhetig
            m_DisplayRect.X = rectLeft
            m_DisplayRect.Y = newTopInt
        End If
    End Sub

    'Procedure sizing of the rectangle from the bottom left corner(location is expressed in View coordinates)
    Public Overridable Sub SizeBottomLeftFromView(ByVal location As Point)
        Dim newLeft As Integer
        Dim newHorSize As Double
        Dim newVerSize As Double
        Dim newBottom As Double
        Dim newHetig As Integer
        Dim newLarg As Integer

        Dim right As Integer = m_DisplayRect.Right
        newHorSize = right - (CDbl(location.X) / GlobalData.m_ViewZoom)
        Dim rectTop As Integer = m_DisplayRect.Top
        ' Height follows width through m_LastHWRatio while the right and top edges stay fixed,
        ' so the bottom edge is derived from the top.
        newVerSize = newHorSize * m_LastHWRatio
        newBottom = newVerSize + rectTop
        newLeft = CInt(CDbl(location.X) / GlobalData.m_ViewZoom)
        Dim newBottomInt As Integer = CInt(newBottom)
        newLarg = CInt(newHorSize)
        newHetig = CInt(newVerSize)
        'Test min and max dimension
        If newLarg < GlobalData.MIN_RECT_WIDTH Then Exit Sub
        If newLarg > m_MaxWidth Then Exit Sub
        If newHetig < GlobalData.MIN_RECT_HEIGHT Then Exit Sub
        If newHetig > m_MaxHeight Then Exit Sub
        'Test if the area is respected
        If newLarg * newHetig > m_MaxArea Then Exit Sub
        'Test if the coordinates are in the good range
        If newLeft >= LimitLeft And right <= LimitRight And rectTop >= LimitTop And newBottomInt <= LimitBottom Then
            m_DisplayRect.Width = newLarg
            m_DisplayRect.Height = newHetig
            m_DisplayRect.X = newLeft
            m_DisplayRect.Y = rectTop
        End If
    End Sub

    'Procedure sizing of the rectangle from the bottom right corner(location is expressed in View coordinates)
    Public Overridable Sub SizeBottomRightFromView(ByVal location As Point)
        Dim newHorSize As Double
        Dim newVerSize As Double
        Dim newBottom As Double
        Dim localhetig As Integer
        Dim localLarg As Integer

        Dim rectLeft As Integer = m_DisplayRect.Left
        Dim newRight As Double = CDbl(location.X) / GlobalData.m_ViewZoom
        newHorSize = newRight - rectLeft
        Dim rectTop As Integer = m_DisplayRect.Top
        ' Height follows width through m_LastHWRatio while the top-left corner stays fixed.
        newVerSize = newHorSize * m_LastHWRatio
        newBottom = newVerSize + rectTop

        Dim newRightInt As Integer = CInt(newRight)
        Dim newBottomInt As Integer = CInt(newBottom)
        localLarg = CInt(newHorSize)
        localhetig = CInt(newVerSize)
        'Test min and max dimension
        If localLarg < GlobalData.MIN_RECT_WIDTH Then Exit Sub
        If localLarg > m_MaxWidth Then Exit Sub
        If localhetig < GlobalData.MIN_RECT_HEIGHT Then Exit Sub
        If localhetig > m_MaxHeight Then Exit Sub
        'Test if the area is respected
        If localLarg * localhetig > m_MaxArea Then Exit Sub
        'Test if the coordinates are in the good range
        If rectLeft >= LimitLeft And newRightInt <= LimitRight And rectTop >= LimitTop And newBottomInt <= LimitBottom Then
            m_DisplayRect.Width = localLarg
            m_DisplayRect.Height = localhetig
            m_DisplayRect.X = rectLeft
            m_DisplayRect.Y = rectTop
        End If
    End Sub

    'Procedure to set directly the dimensions of the rectangle
    Public Overridable Sub SetDimensions(ByVal newWidth As Integer, ByVal newHeight As Integer)
        ' Min is applied before max, so if m_MaxWidth or m_MaxHeight is below the minimum, the
        ' max wins.
        If newWidth < GlobalData.MIN_RECT_WIDTH Then newWidth = GlobalData.MIN_RECT_WIDTH
        If newHeight < GlobalData.MIN_RECT_HEIGHT Then newHeight = GlobalData.MIN_RECT_HEIGHT
        If newWidth > m_MaxWidth Then newWidth = m_MaxWidth
        If newHeight > m_MaxHeight Then newHeight = m_MaxHeight

        ' The rect is shifted up or left to keep the new size inside the limits before the
        ' size is applied. The Width and Height setters then refresh the aspect ratio.
        If Me.Left + newWidth > LimitRight Then
            Me.Left = LimitRight - newWidth
        End If
        If Me.Top + newHeight > LimitBottom Then
            Me.Top = LimitBottom - newHeight
        End If
        Me.Width = newWidth
        Me.Height = newHeight
    End Sub

    'Property that return or set if the display rectangle is currently used (displayed or not)
    Public Property Used() As Boolean
        Set(ByVal value As Boolean)
            m_bUsed = value
            If m_TestForOverlapping Then
                If value = False Then
                    'It means that the rectangle is not used and hence doesn t have to be tested for overlapping
                    OverlapTest.RemoveRect(Me)
                Else
                    OverlapTest.AddRect(Me)
                    ' The rect is treated as just moved so that Overlaps pushes it clear of
                    ' its neighbours. The current rect is saved as the starting rect, so a
                    ' final revert goes back to the rect as it was when it became used.
                    BeginRectOperationFromView(RectOperationsFromView.Move)
                    Overlaps()
                End If
            End If
            If m_TestForProximity AndAlso m_ProximityGroup IsNot Nothing Then
                If value = False Then
                    'It means that the rectangle is not used and hence doesn t have to be tested for overlapping
                    m_ProximityGroup.RemoveRect(Me)
                Else
                    m_ProximityGroup.AddRect(Me)
                End If
            End If
        End Set

        Get
            Return m_bUsed
        End Get
    End Property

    Public ReadOnly Property UsedAsDefault(ByVal forWichOrientation As Integer) As Boolean
        Get
            ' Index 0 is landscape and 1 is portrait. Any other index throws, because the
            ' arrays have two elements.
            Return m_bUsedAsDefault(forWichOrientation)
        End Get
    End Property

    Public Property DefaultRect(ByVal forWichOrientation As Integer) As Rectangle
        Set(ByVal value As Rectangle)
            m_DefaultRects(forWichOrientation) = value
        End Set
        Get
            Return m_DefaultRects(forWichOrientation)
        End Get
    End Property

    Public Sub ResetDefaultIsUsed(ByVal forWichOrientation As Integer)
        ' Restores the used state defined for the given orientation. This goes through the
        ' Used setter, so overlap and proximity registration follow.
        Me.Used = m_bUsedAsDefault(forWichOrientation)
    End Sub

    ''' <summary>
    ''' The collection holds key names on entry. Each key's value is appended, then the first
    ''' keys are removed, leaving only the values in key order. For example, [A,B] becomes
    ''' [A,B,vA,vB] and then [vA,vB].
    ''' </summary>
    Protected Shared Sub ReplaceKeysWithValues(ByVal info As Collection, ByVal params As System.Collections.Specialized.NameValueCollection)
        Dim nPar As Integer = info.Count
        Dim i As Integer
        For i = 1 To nPar
            info.Add(params(CStr(info(i))))
        Next i
        For i = 1 To nPar
            info.Remove(1)
        Next i
    End Sub

    ''' <summary>
    ''' Reads FieldPositionInGrid and PreventAutoSize of a loaded section. A missing or unparsable
    ''' key gives no grid position and auto-size prevented.
    ''' </summary>
    Protected Sub ApplyGridPositionAndAutoSize(ByVal params As System.Collections.Specialized.NameValueCollection)
        m_IndexOfWrappingDisplayParameter = -1
        m_PreventAutoSize = True
        Try
            If (params("FieldPositionInGrid") IsNot Nothing) Then
                m_IndexOfWrappingDisplayParameter = CInt(params("FieldPositionInGrid"))
            End If
        Catch ex As Exception
            m_IndexOfWrappingDisplayParameter = -1
        End Try
        Try
            If (params("PreventAutoSize") IsNot Nothing) Then
                m_PreventAutoSize = CBool(params("PreventAutoSize"))
            End If
        Catch ex As Exception
            m_PreventAutoSize = True
        End Try
    End Sub

    'Property for the current rect
    Public Property Rect() As Rectangle
        Set(ByVal value As Rectangle)
            m_DisplayRect = value
            ' A rect set directly, for example from a file or a form, becomes the new
            ' reference for corner-resize aspect ratio.
            BackupCurrentHWRatio()
        End Set
        Get
            Return m_DisplayRect
        End Get
    End Property

    'The current rect under the name the rect classes and the program use: the same value as Rect
    Public Property DisplayRect() As Rectangle
        Set(ByVal value As Rectangle)
            Me.Rect = value
        End Set
        Get
            Return m_DisplayRect
        End Get
    End Property

    'The unzoomed on-screen rect, as the text rects name it
    Protected Property m_OnScreenRectangle() As Rectangle
        Set(ByVal value As Rectangle)
            Me.Rect = value
        End Set
        Get
            Return m_DisplayRect
        End Get
    End Property

    'The current rect in the panel's unrotated frame, mapped by the effective display rotation as the export maps rects
    Public ReadOnly Property UnrotatedRect() As Rectangle
        Get
            Select Case g_EffectiveDisplayRotation
                Case StandardRotations._90deg
                    Return New Rectangle(DisplayResolutionY - m_DisplayRect.Bottom, m_DisplayRect.Left, m_DisplayRect.Height, m_DisplayRect.Width)
                Case StandardRotations._180deg
                    Return New Rectangle(DisplayResolutionX - m_DisplayRect.Right, DisplayResolutionY - m_DisplayRect.Bottom, m_DisplayRect.Width, m_DisplayRect.Height)
                Case StandardRotations._270deg
                    Return New Rectangle(m_DisplayRect.Top, DisplayResolutionX - m_DisplayRect.Right, m_DisplayRect.Height, m_DisplayRect.Width)
                Case Else
                    Return m_DisplayRect
            End Select
        End Get
    End Property

    'Property that return or set the left of the current rect
    Public Property Left() As Integer
        Set(ByVal value As Integer)
            m_DisplayRect.X = value
        End Set
        Get
            Return m_DisplayRect.X
        End Get
    End Property

    'Property that return or set the top of the current rect
    Public Property Top() As Integer
        Set(ByVal value As Integer)
            m_DisplayRect.Y = value
        End Set
        Get
            Return m_DisplayRect.Y
        End Get
    End Property

    'Property that return or set the width of the current rect
    Public Property Width() As Integer
        Set(ByVal value As Integer)
            m_DisplayRect.Width = value
            BackupCurrentHWRatio()
        End Set
        Get
            Return m_DisplayRect.Width
        End Get
    End Property

    'Property that return or set the height of the current rect
    Public Property Height() As Integer
        Set(ByVal value As Integer)
            m_DisplayRect.Height = value
            BackupCurrentHWRatio()
        End Set
        Get
            Return m_DisplayRect.Height
        End Get
    End Property

    Public ReadOnly Property ViewWidth As Integer
        Get
            ' The product with the zoom is rounded when it is converted to Integer, so
            ' ViewRect may differ by a pixel from ViewRight - ViewLeft.
            Return m_DisplayRect.Width * GlobalData.m_ViewZoom
        End Get
    End Property

    Public ReadOnly Property ViewHeight As Integer
        Get
            Return m_DisplayRect.Height * GlobalData.m_ViewZoom
        End Get
    End Property

    'Property that return the left and top of the given rect in View coordinate
    Public ReadOnly Property ViewLeft() As Integer
        Get
            Return CInt(m_DisplayRect.Left * GlobalData.m_ViewZoom)
        End Get
    End Property

    Public ReadOnly Property ViewRight() As Integer
        Get
            Return CInt(m_DisplayRect.Right * GlobalData.m_ViewZoom)
        End Get
    End Property

    Public ReadOnly Property ViewTop() As Integer
        Get
            Return CInt(m_DisplayRect.Top * GlobalData.m_ViewZoom)
        End Get
    End Property

    Public ReadOnly Property ViewBottom() As Integer
        Get
            Return CInt(m_DisplayRect.Bottom * GlobalData.m_ViewZoom)
        End Get
    End Property

    'Return the current rect location in View coordinate
    Public ReadOnly Property ViewLocation() As Point
        Get
            Return New Point(ViewLeft, ViewTop)
        End Get
    End Property

    'Return the current rect in View coordinate
    Public ReadOnly Property ViewRect() As Rectangle
        Get
            Return New Rectangle(ViewLeft, ViewTop, ViewWidth, ViewHeight)
        End Get
    End Property

    'Set the mouse coordinate relative to the current rectangle
    Public WriteOnly Property MouseOffset() As Point
        Set(value As Point)
            ' The offset is stored in view pixels. MoveFromView subtracts it before converting
            ' to device pixels.
            m_szMouseOffset.X = (value.X - ViewLeft)
            m_szMouseOffset.Y = (value.Y - ViewTop)
        End Set
    End Property

    Public WriteOnly Property Limits() As Rectangle
        Set(ByVal value As Rectangle)
            LimitLeft = value.Left
            ' Right and Bottom are exclusive edges (X + Width and Y + Height), and the fit
            ' checks compare them with "<=" against these limits.
            LimitRight = value.Right
            LimitTop = value.Top
            LimitBottom = value.Bottom
        End Set
    End Property

    Public Property LockedSize() As Boolean
        Get
            Return m_LockedSize
        End Get
        Set(ByVal value As Boolean)
            m_LockedSize = value
        End Set
    End Property
    Public Property PreventAutoSize() As Boolean
        Get
            Return m_PreventAutoSize
        End Get
        Set(ByVal value As Boolean)
            m_PreventAutoSize = value
        End Set
    End Property

    'Get or Set The variable defining the item name
    Public Property ItemName() As DisplayItem
        Set(ByVal value As DisplayItem)
            m_ItemName = value
        End Set
        Get
            Return m_ItemName
        End Get
    End Property

    'Get or Set The index of the associated row
    Public Property AssociatedRowIndex() As Integer
        Set(ByVal value As Integer)
            m_AssociatedRowIndex = value
        End Set
        Get
            Return m_AssociatedRowIndex
        End Get
    End Property

    'Property or Set The background color of the rectangle
    Public Property BackColor() As Color
        Set(ByVal value As Color)
            m_BackColor = value
        End Set
        Get
            Return m_BackColor
        End Get
    End Property

    Public ReadOnly Property BackColor16() As UInt16
        Get
            Dim red, green, blue As Integer
            Dim s As UInt16
            red = (m_BackColor.R * 31) / 255
            green = (m_BackColor.G * 63) / 255
            blue = (m_BackColor.B * 31) / 255
            ' Packs the colour as RGB565: red in the top 5 bits, green in the middle 6, blue
            ' in the low 5. Each channel is scaled to 0..31 or 0..63 and rounded when the
            ' Double is stored into an Integer. For example R=255, G=128, B=0 gives 31, 32 and
            ' 0, so s = 31*2048 + 32*32 = 64512. The largest result is 65535, which fits a
            ' UInt16.
            s = (red * 2 ^ 11) + (green * 2 ^ 5) + blue
            Return s
        End Get
    End Property

    'Property or Set The parent display's background color of the rectangle
    Public Property ParentDisplayBackColor() As Color
        Set(ByVal value As Color)
            m_ParentDisplayBkColor = value
        End Set
        Get
            Return m_ParentDisplayBkColor
        End Get
    End Property

    Public ReadOnly Property ParentDisplayBackColor16() As UInt16
        Get
            Dim red, green, blue As Integer
            Dim s As UInt16
            red = (m_ParentDisplayBkColor.R * 31) / 255
            green = (m_ParentDisplayBkColor.G * 63) / 255
            blue = (m_ParentDisplayBkColor.B * 31) / 255
            ' Same RGB565 packing as BackColor16, applied to the parent display colour; white
            ' gives 65535 and black gives 0.
            s = (red * 2 ^ 11) + (green * 2 ^ 5) + blue
            Return s
        End Get
    End Property

    'Property to or Get The maximum width allowed for the display rect
    Public Property MaxSize() As Size
        Get
            Return New Size(m_MaxWidth, m_MaxHeight)
        End Get
        Set(value As Size)
            m_MaxWidth = value.Width
            m_MaxHeight = value.Height
        End Set
    End Property

    'Property to or Get The maximum Area allowed for the display rect
    Public Property MaxArea() As Integer
        Get
            Return m_MaxArea
        End Get
        Set(value As Integer)
            m_MaxArea = value
        End Set
    End Property

    'Function called in the Inherited draw methods to display the grid surronding the current
    Protected Sub DrawMillimeteredRulers(ByVal g As Graphics, ByVal transparentBackground As Boolean)
        If GlobalData.g_MillimiteredRulersEnabled = False Then Return
        'define solid brush to fill gradient for shadows on the four sides
        Dim mySolidBrush As SolidBrush = Nothing
        If transparentBackground Then
            mySolidBrush = New SolidBrush(Color.FromArgb(30, 255, 255, 255))
        Else
            mySolidBrush = New SolidBrush(Color.FromArgb(255, 0, 0, 0))
        End If
        'draws rulers on the outside edges of main w38 graphics area
        'draw top h ruler

        Dim horiznontalPxPerMM As Single = 1 / GlobalData.g_TargetDisplayPixelPitchX
        ' Pitch is in millimetres per device pixel, so its inverse is pixels per millimetre.
        ' For example, a pitch of 0.2 gives 5 px per mm.
        Dim verticalPxPerMM As Single = 1 / GlobalData.g_TargetDisplayPixelPitchY
        ' At 90 and 270 degrees the device axes are swapped on screen, so the horizontal and
        ' vertical pitches trade places.
        If (GlobalData.g_EffectiveDisplayRotation = StandardRotations._90deg OrElse GlobalData.g_EffectiveDisplayRotation = StandardRotations._270deg) Then
            horiznontalPxPerMM = 1 / GlobalData.g_TargetDisplayPixelPitchY
            verticalPxPerMM = 1 / GlobalData.g_TargetDisplayPixelPitchX
        End If
        ' No ruler is drawn on a side where a proximity test with 20 is true for that side.
        ' The other sides are still drawn.
        If m_TestForProximity AndAlso m_ProximityGroup IsNot Nothing AndAlso m_ProximityGroup.ProximityTestTop(Me, 20) Then
            'Just do nothing for the moment
        Else
            If transparentBackground Then
                g.FillRectangle(mySolidBrush, New RectangleF(ViewLeft, ViewTop - 20, ViewWidth, 20))
            Else
                g.FillRectangle(mySolidBrush, New RectangleF(ViewLeft - 20, ViewTop - 20, ViewWidth + 43, 20))
            End If
            _DrawMillimeteredRulerHor(g, ViewTop, -1, horiznontalPxPerMM)
        End If
        If m_TestForProximity AndAlso m_ProximityGroup IsNot Nothing AndAlso m_ProximityGroup.ProximityTestBottom(Me, 20) Then
            'Just do nothing for the moment
        Else
            If transparentBackground Then
                g.FillRectangle(mySolidBrush, New RectangleF(ViewLeft, ViewBottom, ViewWidth, 20))
            Else
                g.FillRectangle(mySolidBrush, New RectangleF(ViewLeft - 20, ViewBottom, ViewWidth + 43, 23))
            End If
            _DrawMillimeteredRulerHor(g, ViewBottom, 1, horiznontalPxPerMM)
        End If
        'draw left v ruler
        If m_TestForProximity AndAlso m_ProximityGroup IsNot Nothing AndAlso m_ProximityGroup.ProximityTestLeft(Me, 20) Then
            'Just do nothing for the moment
        Else
            If transparentBackground Then
                g.FillRectangle(mySolidBrush, New RectangleF(ViewLeft - 20, ViewTop, 20, ViewHeight))
            Else
                g.FillRectangle(mySolidBrush, New RectangleF(ViewLeft - 20, ViewTop - 20, 20, ViewHeight + 43))
            End If
            _DrawMillimeteredRulerVer(g, ViewLeft, -1, verticalPxPerMM)
        End If
        'draw right v ruler
        If m_TestForProximity AndAlso m_ProximityGroup IsNot Nothing AndAlso m_ProximityGroup.ProximityTestRight(Me, 20) Then
            'Just do nothing for the moment
        Else
            If transparentBackground Then
                g.FillRectangle(mySolidBrush, New RectangleF(ViewRight, ViewTop, 20, ViewHeight))
            Else
                g.FillRectangle(mySolidBrush, New RectangleF(ViewRight, ViewTop - 20, 23, ViewHeight + 43))
            End If
            _DrawMillimeteredRulerVer(g, ViewRight, 1, verticalPxPerMM)
        End If
        mySolidBrush.Dispose()
        Return
    End Sub

    Private Sub _DrawMillimeteredRulerHor(ByVal g As Graphics, _
                                        ByVal y As Single, _
                                        ByVal outSideSign As Single, _
                                        ByVal px_per_mm_hor As Single)
        'draw h ruler				
        Dim tickLength As Single = 3 '-- shorten the ticks on the ruler to give more room for the text
        Dim milliMeters As Integer = 0
        Dim ix As Single
        Dim dx As Integer
        Dim iy As Single
        Dim labelFont As New Font("Arial", 10, FontStyle.Regular, GraphicsUnit.Pixel, 0)
        ' One tick is drawn per millimetre. Ticks are 10 long at each centimetre, where they
        ' also get a label, 5 long at each half centimetre, and 3 long otherwise.
        For ix = ViewLeft To ViewLeft + ViewWidth Step px_per_mm_hor * GlobalData.m_ViewZoom                '-- draw all ticks
            ' dx is the centimetre number used as the label.
            dx = CInt(milliMeters / 10)
            ' milliMeters = 0 already satisfies Mod 10 = 0, so the first tick is always a
            ' labelled centimetre tick.
            If milliMeters Mod 10 = 0 OrElse milliMeters = 0 Then
                tickLength = 10
                '-- show the label every centimeter
                iy = CSng(IIf(outSideSign > 0, y + tickLength, y - tickLength - 10))
                ' Single-digit labels are shifted by 1 px and longer labels by 5 px, which
                ' roughly centres the text on the tick.
                g.DrawString(String.Format("{0}", dx), _
                labelFont, _
                Brushes.DarkGray, _
                CInt(IIf(dx < 10, ix - outSideSign * 1, ix - outSideSign * 5)), iy)
            ElseIf (milliMeters Mod 5 = 0) Then
                tickLength = 5
            Else
                tickLength = 3
            End If
            g.DrawLine(Pens.DarkGray, ix, y, ix, y + outSideSign * tickLength)
            milliMeters += 1
        Next
        labelFont.Dispose()
    End Sub

    Private Sub _DrawMillimeteredRulerVer(ByVal g As Graphics, _
                                        ByVal x As Single, _
                                        ByVal outSideSign As Single, _
                                        ByVal px_per_mm_ver As Single)
        'draw v ruler
        Dim tickLength As Single = 3 '-- shorten the ticks on the ruler to give more room for the text
        Dim milliMeters As Integer = 0
        Dim iy As Single
        Dim ix As Single
        Dim labelFont As New Font("Arial", 10, FontStyle.Regular, GraphicsUnit.Pixel, 0)
        For iy = ViewTop To ViewTop + ViewHeight Step px_per_mm_ver * GlobalData.m_ViewZoom               '-- draw all ticks
            If milliMeters Mod 10 = 0 OrElse milliMeters = 0 Then
                tickLength = 10
                '-- show the label every centimeter
                ix = CSng(IIf(outSideSign > 0, x + tickLength - 3, x - tickLength - 10))
                ' milliMeters is a multiple of 10 here, so the division prints a whole
                ' centimetre number.
                g.DrawString(String.Format("{0}", milliMeters / 10), _
                labelFont, _
                Brushes.DarkGray, _
                ix, iy)
            ElseIf (milliMeters Mod 5 = 0) Then
                tickLength = 5
            Else
                tickLength = 3
            End If
            ' outSideSign sets which side the ticks grow toward: -1 is left or up, 1 is right
            ' or down.
            g.DrawLine(Pens.DarkGray, x, iy, x + outSideSign * tickLength, iy)
            milliMeters += 1
        Next
        labelFont.Dispose()
    End Sub

#End Region

    Protected m_strFileSection As String

    Public MustOverride Sub Load(ByRef f As TextReader, Optional ByVal strPath As String = "") Implements IExportableGroup.Load

    Public MustOverride Sub Load(ByVal fileContent As StringBuilder, Optional ByVal strPath As String = "") Implements IExportableGroup.Load


    Public MustOverride Sub Save(ByRef f As TextWriter, _
                         Optional ByVal strPath As String = "", _
                         Optional ByVal bForceBmpExt As Boolean = False, _
                         Optional ByVal bForcePngExt As Boolean = False, _
                         Optional ByVal bRemoveDuplicateNames As Boolean = False) Implements IExportableGroup.Save

    Public MustOverride Sub LoadTempFile(fileContent As StringBuilder) Implements IExportableGroup.LoadTempFile

    Public MustOverride Sub LoadTempFile(ByRef f As TextReader) Implements IExportableGroup.LoadTempFile

    Public MustOverride Sub SaveTempFile(ByRef f As TextWriter) Implements IExportableGroup.SaveTempFile

    Public MustOverride Sub Export(ByRef f As TextWriter) Implements IExportableGroup.Export

    Public MustOverride Sub Draw(ByRef gr As System.Drawing.Graphics, ByVal rotation As StandardRotations)

    Public MustOverride Sub DrawOnBitmap(ByRef gr As System.Drawing.Graphics, ByVal rotation As StandardRotations)

    Public MustOverride Sub DrawFor43Inches(ByRef gr As System.Drawing.Graphics, ByVal rotation As StandardRotations, Optional ByVal forceTranspColorToFirstPixel As Boolean = False)

    Public MustOverride Function LoadDefaultValues(ByVal defaultPrjContent As StringBuilder, ByVal forWichOrientation As Integer) As System.Collections.Specialized.NameValueCollection

End Class
