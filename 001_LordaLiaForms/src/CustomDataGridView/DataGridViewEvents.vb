' Declares the handler signature for hover events that carry HoverEventArgs.
Imports System.Windows.Forms

Namespace CustomDataGridView
    Public Delegate Sub HoverEventHandler(sender As Object, e As HoverEventArgs)

End Namespace
