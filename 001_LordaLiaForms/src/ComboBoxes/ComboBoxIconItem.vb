Namespace ComboBoxes
    ''' <summary>
    ''' An item of ComboImage: its text and the index of its image in the combo's ImageList
    ''' (-1 draws the text alone).
    ''' </summary>
    Public Class ComboBoxIconItem
        Public Property Text As String = ""
        Public Property ImageIndex As Integer = -1

        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class
End Namespace
