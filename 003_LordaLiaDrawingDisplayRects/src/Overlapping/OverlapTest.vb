' Keeps one module-level list of DisplayRect items shared by every caller, and answers overlap
' questions using each item's UnrotatedRect bounds. Callers fill the list with AddRect, may
' reorder it with one of the sort methods, and then call a HitTest overload. HitTest reports the
' first other rectangle in list order that overlaps the given one, so the sort chosen decides
' which overlap is found. Reset empties the list between passes.
Imports System.Collections.Generic
Imports System.Drawing

Namespace Overlapping
Friend Module OverlapTest

#Region "Class Variables and Properties"

    ''' <summary>
    ''' Created by the first AddRect and Nothing until then, so RectsCount, the sorts and HitTest
    ''' need AddRect to have run first.
    ''' </summary>
    Private m_RectsArray As List(Of DisplayRect) = Nothing

    Friend ReadOnly Property RectsCount() As Integer
        Get
            Return m_RectsArray.Count
        End Get
    End Property

#End Region

#Region "Public Member Methods"

    Friend Sub Reset()
        ' Clears the entries but keeps the list object. Before any AddRect it does nothing.
        If m_RectsArray IsNot Nothing Then m_RectsArray.Clear()
    End Sub

    Friend Sub AddRect(ByRef rectangle As DisplayRect)
        If m_RectsArray Is Nothing Then
            m_RectsArray = New List(Of DisplayRect)
        End If

        ' Entries that List.Contains already finds are not added again.
        If Not m_RectsArray.Contains(rectangle) Then
            m_RectsArray.Add(rectangle)
        End If
    End Sub

    Friend Sub RemoveRect(ByRef rectangle As DisplayRect)
        If m_RectsArray Is Nothing _
            Or rectangle Is Nothing Then Exit Sub

        If m_RectsArray.Contains(rectangle) Then
            m_RectsArray.Remove(rectangle)
        End If
    End Sub

    ''' <summary>
    ''' Each comparer subtracts the two edge coordinates, so swapping the operands reverses the
    ''' order. List.Sort is not stable, so rectangles with equal edges may end up in any order.
    ''' </summary>
    Friend Sub SortByLeftAscending()
        m_RectsArray.Sort(New SortByLeftAscendingComparer)
    End Sub
    Private Class SortByLeftAscendingComparer
        Implements IComparer(Of DisplayRect)
        Public Function Compare(ByVal x As DisplayRect,
           ByVal y As DisplayRect) As Integer _
           Implements IComparer(Of DisplayRect).Compare
            Return x.UnrotatedRect.Left - y.UnrotatedRect.Left
        End Function
    End Class

    Friend Sub SortByLeftDescending()
        m_RectsArray.Sort(New SortByLeftDescendingComparer)
    End Sub
    Private Class SortByLeftDescendingComparer
        Implements IComparer(Of DisplayRect)
        Public Function Compare(ByVal x As DisplayRect,
           ByVal y As DisplayRect) As Integer _
           Implements IComparer(Of DisplayRect).Compare
            Return y.UnrotatedRect.Left - x.UnrotatedRect.Left
        End Function
    End Class

    Friend Sub SortByTopAscending()
        m_RectsArray.Sort(New SortByTopAscendingComparer)
    End Sub
    Private Class SortByTopAscendingComparer
        Implements IComparer(Of DisplayRect)
        Public Function Compare(ByVal x As DisplayRect,
           ByVal y As DisplayRect) As Integer _
           Implements IComparer(Of DisplayRect).Compare
            Return x.UnrotatedRect.Top - y.UnrotatedRect.Top
        End Function
    End Class

    Friend Sub SortByTopDescending()
        m_RectsArray.Sort(New SortByTopDescendingComparer)
    End Sub
    Private Class SortByTopDescendingComparer
        Implements IComparer(Of DisplayRect)
        Public Function Compare(ByVal x As DisplayRect,
           ByVal y As DisplayRect) As Integer _
           Implements IComparer(Of DisplayRect).Compare
            Return y.UnrotatedRect.Top - x.UnrotatedRect.Top
        End Function
    End Class

    Friend Function HitTest(ByRef rect As DisplayRect, ByRef intersection As Rectangle) As Boolean
        Dim rectResult As Rectangle

        For Each testRect As DisplayRect In m_RectsArray
            ' Self is recognised by ItemName, so any other entry with the same name is skipped
            ' too.
            If testRect.ItemName = rect.ItemName Then Continue For ' don't compare to self
            If rect.UnrotatedRect.IntersectsWith(testRect.UnrotatedRect) Then
                ' Rectangle is a structure, so this copy is cut down to the overlap without
                ' changing rect. For example, (0,0,10,10) against (5,5,10,10) gives (5,5,5,5).
                rectResult = rect.UnrotatedRect
                rectResult.Intersect(testRect.UnrotatedRect)
                intersection = rectResult
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Same search as the overload above, but it also returns the bounds of the rectangle that was
    ''' hit.
    ''' </summary>
    Friend Function HitTest(ByRef rect As DisplayRect, ByRef intersection As Rectangle, ByRef intersectedRect As Rectangle) As Boolean
        Dim rectResult As Rectangle

        For Each testRect As DisplayRect In m_RectsArray
            If testRect.ItemName = rect.ItemName Then Continue For ' don't compare to self
            If rect.UnrotatedRect.IntersectsWith(testRect.UnrotatedRect) Then
                rectResult = rect.UnrotatedRect
                rectResult.Intersect(testRect.UnrotatedRect)
                intersection = rectResult
                intersectedRect = testRect.UnrotatedRect
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' startRect is used only by the filter. The overlap is still tested against rect's own bounds,
    ''' and no intersection area is returned.
    ''' </summary>
    Friend Function HitTest(ByRef rect As DisplayRect, ByVal startRect As Rectangle, ByRef intersectedRect As Rectangle,
                         ByVal furtherTest As FurtherTests) As Boolean

        For Each testRect As DisplayRect In m_RectsArray
            If testRect.ItemName = rect.ItemName Then Continue For ' don't compare to self
            Select Case furtherTest
                Case FurtherTests.None
                ' Keeps only candidates lying fully left of startRect or touching its left edge.
                ' With startRect.Left at 100, a candidate with Right 120 is skipped and one with
                ' Right 100 is tested.
                Case FurtherTests.TestRightIntersectedGeLeftCurrent
                    If testRect.UnrotatedRect.Right > startRect.Left Then Continue For
            End Select
            If rect.UnrotatedRect.IntersectsWith(testRect.UnrotatedRect) Then
                intersectedRect = testRect.UnrotatedRect
                Return True
            End If
        Next

        Return False
    End Function

#End Region 'Public Member Methods

    Friend Enum FurtherTests
        None
        TestRightIntersectedGeLeftCurrent
    End Enum

End Module
End Namespace
