' Tests, one side at a time, whether a DisplayRect sits within a margin of a display edge or of
' another rectangle in its group. Groups are stored by name in the shared ProximityGroups
' dictionary. Each side test first checks the display edge, then builds a strip 1.5 margins wide
' along that side and asks HitTest whether any other member overlaps the strip.
Imports System.Collections.Generic
Imports System.Drawing

Namespace Proximity
Public Module ProximityTest
    ''' <summary>
    ''' Reset empties each group's list but keeps the groups themselves.
    ''' </summary>
    Public ProximityGroups As New Dictionary(Of String, ProximityTestGroup)

    Public Sub Reset()
        For Each rectGroup In ProximityGroups.Values
            rectGroup.Reset()
        Next
    End Sub
End Module

Public Class ProximityTestGroup

#Region " ProximityTestGroup "

    'Used for looking for rectangles that might fall on top of each other
    '(essentially for creating new rectangles from other rectangles)

    Private m_RectsArray As List(Of DisplayRect) = Nothing

    Public ReadOnly Property RectsCount() As Integer
        Get
            Return m_RectsArray.Count
        End Get
    End Property

    Public Sub New()

    End Sub

    Public Sub Reset()
        If m_RectsArray IsNot Nothing Then m_RectsArray.Clear()
    End Sub

    Public Sub AddRect(ByRef rectangle As DisplayRect)
        If m_RectsArray Is Nothing Then
            m_RectsArray = New List(Of DisplayRect)
        End If

        If Not m_RectsArray.Contains(rectangle) Then
            m_RectsArray.Add(rectangle)
        End If
    End Sub

    Public Sub RemoveRect(ByRef rectangle As DisplayRect)
        If m_RectsArray Is Nothing _
            Or rectangle Is Nothing Then Exit Sub

        If m_RectsArray.Contains(rectangle) Then
            m_RectsArray.Remove(rectangle)
        End If
    End Sub

    Public Function ProximityTestLeft(ByRef rect As DisplayRect, margin As Integer) As Boolean
        If rect.UnrotatedRect.Left < margin Then Return True

        ' For margin 10 and a rect with Left 50, Top 20 and Height 30, the strip is (35, 20, 15,
        ' 30). CInt rounds halves to even, so margin 5 gives width 8.
        Return HitTest(rect,
            New Rectangle(rect.UnrotatedRect.Left - CInt(1.5 * margin), rect.UnrotatedRect.Top, CInt(1.5 * margin), rect.UnrotatedRect.Height))
    End Function

    Public Function ProximityTestRight(ByRef rect As DisplayRect, margin As Integer) As Boolean
        ' At 0 and 180 degrees the X resolution limits the right side. At other rotations the X
        ' and Y resolutions swap roles.
        If g_EffectiveDisplayRotation = StandardRotations._0deg _
            OrElse g_EffectiveDisplayRotation = StandardRotations._180deg Then
            If (rect.UnrotatedRect.Right + margin > DisplayResolutionX) Then Return True
        Else
            If (rect.UnrotatedRect.Right + margin > DisplayResolutionY) Then Return True
        End If

        ' The strip starts at the rect's right edge (Left + Width).
        Return HitTest(rect,
            New Rectangle(rect.UnrotatedRect.Left + rect.UnrotatedRect.Width, rect.UnrotatedRect.Top, CInt(1.5 * margin), rect.UnrotatedRect.Height))
    End Function

    Public Function ProximityTestTop(ByRef rect As DisplayRect, margin As Integer) As Boolean
        If rect.UnrotatedRect.Top < margin Then Return True

        Return HitTest(rect,
            New Rectangle(rect.UnrotatedRect.Left, rect.UnrotatedRect.Top - CInt(1.5 * margin), rect.UnrotatedRect.Width, CInt(1.5 * margin)))
    End Function

    Public Function ProximityTestBottom(ByRef rect As DisplayRect, margin As Integer) As Boolean
        If g_EffectiveDisplayRotation = StandardRotations._0deg _
            OrElse g_EffectiveDisplayRotation = StandardRotations._180deg Then
            If (rect.UnrotatedRect.Bottom + margin > DisplayResolutionY) Then Return True
        Else
            If (rect.UnrotatedRect.Bottom + margin > DisplayResolutionX) Then Return True
        End If

        Return HitTest(rect,
            New Rectangle(rect.UnrotatedRect.Left, rect.UnrotatedRect.Top + rect.UnrotatedRect.Height, rect.UnrotatedRect.Width, CInt(1.5 * margin)))
    End Function

    Private Function HitTest(rect As DisplayRect, expandedRect As Rectangle) As Boolean

        For Each testRect As DisplayRect In m_RectsArray
            ' Self is found by reference here, not by ItemName.
            If testRect Is rect Then Continue For ' don't compare to self

            ' IntersectsWith needs a true overlap, so a neighbour that only touches the strip's
            ' outer edge does not count.
            If expandedRect.IntersectsWith(testRect.UnrotatedRect) Then Return True
        Next
        Return False
    End Function

#End Region 'ProximityTestGroup
End Class
End Namespace
