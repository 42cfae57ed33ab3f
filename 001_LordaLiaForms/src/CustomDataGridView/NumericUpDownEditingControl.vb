' Lets a NumericUpDown serve as the in-cell editor of a DataGridView by implementing
' IDataGridViewEditingControl. The grid assigns EditingControlDataGridView and the row index, and
' reads and writes the cell value through the formatted-value members. Every value change sets the
' changed flag and marks the grid's current cell dirty. That step goes through the stored grid
' reference, so the grid must be assigned before the value is changed.
Imports System.Windows.Forms.DataGridView

Namespace CustomDataGridView
    Class NumericUpDownEditingControl
        Inherits NumericUpDown
        Implements IDataGridViewEditingControl
        ''' <summary>
        ''' Set by the grid; OnValueChanged relies on it being non-null.
        ''' </summary>
        Private dataGridViewControl As DataGridView
        Private valueIsChanged As Boolean = False
        Private rowIndexNum As Integer

        ''' <summary>
        ''' Minimum is set first; NumericUpDown raises Maximum to a higher Minimum and pulls Value
        ''' into range, so SetRange(200, 300, 5) from 0..100 goes through 200..200 before reaching
        ''' 200..300, and a clamped Value raises ValueChanged.
        ''' </summary>
        Public Sub SetRange(MinValue As Integer, MaxValue As Integer, Increment As Integer)
            Me.Minimum = MinValue
            Me.Maximum = MaxValue
            Me.Increment = Increment
        End Sub


        Public Sub ApplyCellStyleToEditingControl(dataGridViewCellStyle As System.Windows.Forms.DataGridViewCellStyle) Implements System.Windows.Forms.IDataGridViewEditingControl.ApplyCellStyleToEditingControl
        End Sub

        Public Property EditingControlDataGridView() As System.Windows.Forms.DataGridView Implements System.Windows.Forms.IDataGridViewEditingControl.EditingControlDataGridView
            Get
                Return Me.dataGridViewControl
            End Get
            Set(ByVal newValue As System.Windows.Forms.DataGridView)
                Me.dataGridViewControl = newValue
            End Set
        End Property

        Public Property EditingControlFormattedValue() As Object Implements System.Windows.Forms.IDataGridViewEditingControl.EditingControlFormattedValue
            Get
                Return Me.Value()
            End Get
            Set(ByVal newValue As Object)
                ' CDec accepts numbers and numeric strings; a non-numeric string throws
                ' InvalidCastException, and a value outside Minimum..Maximum is rejected by the
                ' Value setter.
                Me.Value = CDec(newValue)
            End Set
        End Property

        Public Property EditingControlRowIndex() As Integer Implements System.Windows.Forms.IDataGridViewEditingControl.EditingControlRowIndex
            Get
                Return rowIndexNum
            End Get
            Set(ByVal newValue As Integer)
                rowIndexNum = newValue
            End Set
        End Property

        Public Property EditingControlValueChanged() As Boolean Implements System.Windows.Forms.IDataGridViewEditingControl.EditingControlValueChanged
            Get
                Return Me.valueIsChanged
            End Get
            Set(ByVal newValue As Boolean)
                Me.valueIsChanged = newValue
            End Set
        End Property

        Public Function EditingControlWantsInputKey( _
            ByVal keyData As System.Windows.Forms.Keys, _
            ByVal dataGridViewWantsInputKey As Boolean _
            ) As Boolean Implements _
                System.Windows.Forms.IDataGridViewEditingControl. _
            EditingControlWantsInputKey

        End Function

        Public ReadOnly Property EditingPanelCursor() As System.Windows.Forms.Cursor Implements System.Windows.Forms.IDataGridViewEditingControl.EditingPanelCursor
            Get
                Return MyBase.Cursor
            End Get
        End Property

        ''' <summary>
        ''' Ignores the error context and returns the Decimal value as a string, while
        ''' EditingControlFormattedValue returns the Decimal itself.
        ''' </summary>
        Public Function GetEditingControlFormattedValue( _
            ByVal context As _
               System.Windows.Forms.DataGridViewDataErrorContexts) _
               As Object Implements _
               System.Windows.Forms.IDataGridViewEditingControl. _
               GetEditingControlFormattedValue
            Return Me.Value.ToString
        End Function

        Public Sub PrepareEditingControlForEdit(ByVal selectAll As Boolean) Implements System.Windows.Forms.IDataGridViewEditingControl.PrepareEditingControlForEdit

        End Sub

        ''' <summary>
        ''' False tells the grid that a value change never requires moving or resizing the editor.
        ''' </summary>
        Public ReadOnly Property RepositionEditingControlOnValueChange() As Boolean Implements System.Windows.Forms.IDataGridViewEditingControl.RepositionEditingControlOnValueChange
            Get
                Return False
            End Get
        End Property

        Protected Overrides Sub OnValueChanged(ByVal eventargs As  _
            System.EventArgs)
            ' Notify the DataGridView that the contents of the cell 
            ' have changed.
            Me.valueIsChanged = True
            ' Setting the flag before notifying means the grid sees EditingControlValueChanged as
            ' True when it reacts to the dirty cell.
            Me.EditingControlDataGridView.NotifyCurrentCellDirty(True)
            MyBase.OnValueChanged(eventargs)
        End Sub
    End Class
End Namespace
