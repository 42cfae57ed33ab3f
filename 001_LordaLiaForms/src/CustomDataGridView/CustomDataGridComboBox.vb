Imports System
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Windows.Forms.DataGridView


Namespace CustomDataGridView
    ''' <summary>
    ''' Grid combo editing control that raises Hover with the index of the list item under the
    ''' mouse.
    ''' </summary>
    Public Class CustomDataGridComboBox
        Inherits DataGridViewComboBoxEditingControl

        Public Event Hover(ByVal sender As Object, ByVal e As HoverEventArgs)
        Private Sub OnHover(ByVal sender As Object, ByVal e As HoverEventArgs)
            RaiseEvent Hover(Me, e)
        End Sub
        'This code allows for me to track what item a mouse pointer is hovering over in a dropped down combobox
        'The combo box is typically set with a style property of Dropdown.
        'Standard processing is implemented by using the MyBase.WndProc.

        'Global mouse pointer coordinates that will be used in this class where xPos is a combobox item x coordinate
        'and yPos is a combobox item y coordinate corresponds to combobox list
        Private yPos As Integer = 0 'Will change from event to event
        Private xPos As Integer = 0 'Will change from event to event
        'Used for determining scrollbar orientation in the combobox when using the scroll wheel
        Private scrollPos As Integer = 0
        'Determines direction of cursor
        Private xFactor As Integer = -1
        'Used for adjusting Y coordinates
        Private simpleOffset As Integer = 0
        'Windows scroll bar width. This proved very dependent on cross platform standards but typically is 17. 
        Private Const SCROLLBAR_WIDTH As Integer = 17
        'Used for adjusting the mouse tracking for combobox items
        Private Const LISTBOX_YOFFSET As Integer = 21

        <StructLayout(LayoutKind.Sequential)> _
        Private Structure SCROLLINFO
            Public cbSize As Integer
            Public fMask As Integer
            Public nMin As Integer
            Public nMax As Integer
            Public nPage As Integer
            Public nPos As Integer
            Public nTrackPos As Integer
        End Structure

        Private Enum ScrollBarDirection
            SB_HORZ = &H0
            SB_VERT = &H1
            SB_CTL = &H2
            SB_BOTH = &H3
        End Enum

        Private Enum ScrollInfoMask
            SIF_RANGE = &H1
            SIF_PAGE = &H2
            SIF_POS = &H4
            SIF_DISABLENOSCROLL = &H8
            SIF_TRACKPOS = &H10
            SIF_ALL = (SIF_RANGE + SIF_PAGE + SIF_POS + SIF_TRACKPOS)
        End Enum

        Protected Overrides Sub WndProc(ByRef msg As Message)
            'Testing whether or not a combobox list item is being hovered over allowing for binding something with the event
            'Rules: Can't be accessing the left side of the list
            If msg.Msg = &H134 Or msg.Msg = &H20 Then
                'Used for capturing mouse clicks or momvement in areas outside of a combo box's client area.
                Dim ItemIndex As Integer = 0
                ' The cursor is converted to this control's client coordinates, and the list
                ' starts below the edit box, so Y is moved up by the box height, or by item height
                ' plus 10 in Simple style.
                Dim cursorPoint As Point = Me.PointToClient(System.Windows.Forms.Cursor.Position)
                xPos = cursorPoint.X
                'Autocollapsing on mouse movement due to anchoring location
                If Me.DropDownStyle = ComboBoxStyle.Simple Then 'I've noticed the difference in height though there doesn't appear to be much of one
                    yPos = cursorPoint.Y - (Me.ItemHeight + 10)
                Else
                    yPos = cursorPoint.Y - Me.Size.Height - 1
                End If
                'Will determine the item index based on the mouse coordinates
                Dim positionResult As Integer = yPos
                ' Repeated subtraction divides by ItemHeight; for example, ItemHeight 15 and yPos
                ' 47 give index 3 with 2 left over.
                While yPos >= Me.ItemHeight
                    yPos -= Me.ItemHeight
                    ItemIndex += 1
                End While
                'Negatives items should not occur and up so -1
                If yPos < 0 Then
                    ' A cursor above the list leaves a negative remainder, so the index becomes
                    ' -1.
                    ItemIndex = -1
                End If
                Dim si As New SCROLLINFO
                si.fMask = ScrollInfoMask.SIF_ALL
                ' cbSize must hold the structure size, seven Integers or 28 bytes, for
                ' GetScrollInfo to fill it.
                si.cbSize = Marshal.SizeOf(si)
                Dim result As Integer = 0
                'This function is very useful to determine the scroll position. Its key to determing the item index since the list box.
                'header handles no translation of coordinates.
                'The return result of GetScrollInfo will return 0 if there is no scroll bar.
                result = GetScrollInfo(If(msg.Msg = &H20, msg.WParam, msg.LParam), ScrollBarDirection.SB_VERT, si)
                'It appeared that the scroll value would cause the cursor to paint itself over the box.
                'xFactor had the effect of adjusting the cursor back and forth
                If result > 0 Then
                    ' The scroll thumb position is added so the visible row becomes an index into
                    ' the whole list.
                    If Me.DropDownStyle <> ComboBoxStyle.Simple Then ItemIndex += si.nTrackPos
                    If Me.DropDownStyle = ComboBoxStyle.Simple Then
                        simpleOffset = si.nTrackPos
                    End If
                End If
                'Account for simple styles offset and height based on suggestions from discussion board
                If Me.DropDownStyle = ComboBoxStyle.Simple Then
                    ItemIndex += simpleOffset
                    ' In Simple style the index is capped near the last visible row; the division
                    ' is floating point, so CInt rounds the cap.
                    If ItemIndex > Me.DropDownHeight / Me.ItemHeight + simpleOffset Then
                        ItemIndex = CInt(Me.DropDownHeight / Me.ItemHeight + simpleOffset - 1)
                    End If
                End If
                'The key assumption is that the cursor is moving only in the vertical of the list. It is collapsed otherwise.
                If Not (xPos > Me.Width - SCROLLBAR_WIDTH Or xPos < 1 Or positionResult < 0 Or positionResult > Me.ItemHeight * Me.MaxDropDownItems And Not Me.DropDownStyle = ComboBoxStyle.Simple) Then
                    Dim he As New HoverEventArgs
                    'Populate object's information 
                    If ItemIndex > Me.Items.Count - 1 Then
                        he.itemIndex = Me.Items.Count - 1
                    Else
                        he.itemIndex = ItemIndex
                    End If
                    OnHover(Me, he)
                    'Retain what new position is since it may be changing
                    'Record x and y coordinates to adjust combobox placement 
                    If scrollPos <> si.nPos Then 'Prevent constant adjustments on cursor being moved but scroll being stationary
                        Cursor.Position = New Point(Cursor.Position.X + xFactor, Cursor.Position.Y)
                        xFactor = 0 - xFactor
                    End If
                End If
                ' The scroll position is recorded for every handled message, even when Hover was
                ' not raised.
                scrollPos = si.nPos
            End If
            ' Base processing always runs; the hover tracking only observes messages.
            MyBase.WndProc(msg)
        End Sub

        ''' <summary>
        ''' GetScrollInfo returns 0 when there is no vertical scroll bar, which leaves the index
        ''' without a scroll offset.
        ''' </summary>
        <DllImport("user32.dll")> _
        Private Shared Function GetScrollInfo(hWnd As IntPtr, fnBar As ScrollBarDirection, ByRef lpsi As SCROLLINFO) As Integer
        End Function
    End Class

    ''' <summary>
    ''' itemIndex is the hovered item's index, or -1 above the list or with no items.
    ''' </summary>
    Public Class HoverEventArgs
        Inherits EventArgs
        Private _itemIndex As Integer = 0
        Public Property itemIndex() As Integer
            Get
                Return _itemIndex
            End Get
            Set(value As Integer)
                _itemIndex = value
            End Set
        End Property
    End Class
End Namespace
