' Names how a rectangle changes: moved whole, or resized by one edge or one corner.
Option Explicit On

Public Enum RectOperationsFromView
    Move
    SizeLeft
    SizeRight
    SizeTop
    SizeBottom
    SizeLeftTop
    SizeLeftBottom
    SizeRightTop
    SizeRightBottom
End Enum
