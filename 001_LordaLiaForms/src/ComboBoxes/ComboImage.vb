' Draws each item of an owner-drawn combo box as an image from the attached ImageList followed by
' its text. It falls back to plain text when the item's ImageIndex is -1 or the item is not a
' ComboBoxIconItem.
Imports System.Drawing
Imports System.Windows.Forms

Namespace ComboBoxes
    Public Class ComboImage
        Inherits ComboBox

        Sub New()
            MyBase.New()
            Me.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        End Sub

        Private ListaImg1 As New ImageList
        Public Property ImageList() As ImageList
            Get
                Return Me.ListaImg1
            End Get
            Set(ByVal val As ImageList)
                ListaImg1 = val
            End Set
        End Property

        Protected Overrides Sub OnDrawItem(ByVal e As System.Windows.Forms.DrawItemEventArgs)
            e.DrawBackground()
            e.DrawFocusRectangle()

            Dim rec As Rectangle
            Dim tamano As New System.Drawing.Size
            Dim tamanoY As Integer
            Dim objItem As New ComboBoxIconItem

            tamano = New Size
            tamano = ListaImg1.ImageSize
            'creamos un rectangulo con los limites del elemento
            rec = New Rectangle(e.Bounds.Left, e.Bounds.Top - CInt(0.5 * (32 - e.Bounds.Height)), e.Bounds.Width, e.Bounds.Height)

            ' The rectangle is moved up by half of (32 minus item height), and text beside an
            ' image is then lowered by half the height; for a 16-pixel item, rec.Top is Bounds.Top
            ' - 8 and tamanoY is 8, so the text starts at Bounds.Top.
            tamanoY = CInt(0.5 * rec.Height)
            Using brocha As New SolidBrush(e.ForeColor)
            Try
                ' An item of another type fails the cast and reaches the Catch, which draws its
                ' ToString; index -1 (the edit area with nothing selected) fails the lookup too
                ' and draws the combo's Text instead.
                objItem = CType(Me.Items(e.Index), ComboBoxIconItem)
                If objItem.ImageIndex <> -1 Then
                    Me.ImageList.Draw(e.Graphics, rec.Left, rec.Top, objItem.ImageIndex)
                    e.Graphics.DrawString(objItem.Text, e.Font, brocha, rec.Left + tamano.Width, rec.Top + tamanoY)
                Else
                    e.Graphics.DrawString(objItem.Text, e.Font, brocha, rec.Left, rec.Top)
                End If

            Catch exc As Exception
                If e.Index <> -1 Then
                    e.Graphics.DrawString(Me.Items(e.Index).ToString(), e.Font, brocha, rec.Left, rec.Top)
                Else
                    e.Graphics.DrawString(Me.Text, e.Font, brocha, rec.Left, rec.Top)
                End If
            End Try
            End Using
            MyBase.OnDrawItem(e)
        End Sub
    End Class
End Namespace
