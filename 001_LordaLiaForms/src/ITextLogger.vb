''' <summary>
''' Contract for a text log that also reports progress, primed with an item count through Init.
''' </summary>
Public Interface ITextLogger
    Sub Init(nExportedItems As Integer)
    Sub IncrementProgress(Optional Increment As Integer = 1)
    Sub Log(logText As String, logProgress As Integer, Optional Finalize As Boolean = False)
    Sub Log(logText As String)
    Sub EndLog()
    Sub Clr()
End Interface
